' Option Compare Text makes every string comparison in this class case-insensitive, including the
' "Action" checks and the Select Case on command names. The class is a COM-visible business object
' for a table that links a pay account to a holdback. It wraps an inner ISAFObject, mData, which
' holds the fields, query and records, and forwards almost every interface member to it. mData is
' created when SAFConnect is first set, so that property must be assigned before any other member
' is used. Execute sends "UpdateTableStruc" to a migration routine, and that routine then forwards
' the same command to mData.
Option Compare Text
Option Explicit On
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFTypeLibNET.SAFDataType
Imports Mellaria.SAF.SAFTypeLibNET.ISAFFieldAttributeEnum
Imports Mellaria.SAF.SAFTypeLibNET.IndexTypeEnum
Imports Mellaria.SAF.SAFTypeLibNET.LinkAttributeEnum
Imports Mellaria.SAF.SAFTypeLibNET.SQLExecuteEnum
Imports Mellaria.SAF.SAFTypeLibNET.ISAFObjectAttributeEnum
Imports Mellaria.SAF.ServFunctions.SAFServFunctions
Imports Mellaria.SAF.SAFParamsTypeLib

<Global.System.Runtime.InteropServices.ComVisibleAttribute(True), Global.System.Runtime.InteropServices.ClassInterfaceAttribute(Global.System.Runtime.InteropServices.ClassInterfaceType.None), Global.System.Runtime.InteropServices.ProgIdAttribute("WRPayAccountRel_NET.WRPayAccountRel"), Global.System.Runtime.InteropServices.ComDefaultInterfaceAttribute(GetType(Mellaria.SAF.SAFTypeLibNET.ISAFObject))> _
Public Class WRPayAccountRel
	Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject

	Private mSAFConnect As Mellaria.SAF.SAFTypeLibNET.ISAFConnect
	''' <summary>
	''' Inner framework object that holds the schema and rows; Nothing until SAFConnect is set.
	''' </summary>
	Private mData As Mellaria.SAF.SAFTypeLibNET.ISAFObject
	''' <summary>
	''' Only stored and returned by Parent; it is never passed on to mData.
	''' </summary>
	Private mParent As Mellaria.SAF.SAFTypeLibNET.ISAFObject
	''' <summary>
	''' Filled by IsValid when validation fails and returned through
	''' Attributes(isaErrorDescription).
	''' </summary>
	Private mErrorDescription As String = ""

	''' <summary>
	''' Runs migration steps chosen by the stored LastStrucChange value and the "Action" parameter,
	''' then always forwards the command to mData. vRet is never assigned, so the result is always
	''' Nothing.
	''' </summary>
	Public Function UpdateTableStruc(ByRef pParams As ISAFParams)
		Dim LastStrucChange As Integer
		Dim vRet As Object = Nothing

		' A missing option comes back as the default 0, and both blocks below skip the value 0.
		LastStrucChange = mSAFConnect.GetOption(0, "Database", "LastStrucChange", 0, False)
		' Values below 38268 use a two-phase copy; values from 38268 to 38420 only delete
		' incomplete rows. For example, 38100 enters this block only, and 38300 enters only the
		' next one.
		If LastStrucChange <> 0 And LastStrucChange < 38268 Then
			If ParamsValue(pParams, "Action") = "Update_Table" Then
				' The copy runs only when a query on the IDWRPayAccount column succeeds, so a
				' table that no longer has that column is skipped.
				If RunQuery(mSAFConnect, "SELECT IDWRPayAccount FROM WRPayAccountRel") Then
					' A leftover temp table is emptied rather than recreated, so running the step
					' again does not duplicate rows.
					If (ExistsTable(mSAFConnect, "tmpWRPayAccountRel")) Then
						mSAFConnect.ExecuteSQL("DELETE FROM tmpWRPayAccountRel")
					Else
						mSAFConnect.ExecuteSQL("CREATE TABLE tmpWRPayAccountRel (ID int, IDWRPayAccount int, IDWRPayHoldback int)")
					End If
					' Only rows that have both ids are saved; rows with either id missing are lost
					' at this step.
					mSAFConnect.ExecuteSQL("INSERT INTO tmpWRPayAccountRel (ID, IDWRPayAccount, IDWRPayHoldback) SELECT ID, IDWRPayAccount, IDWRPayHoldback FROM WRPayAccountRel WHERE IDWRPayAccount IS NOT NULL AND IDWRPayHoldback IS NOT NULL")
				End If
			ElseIf ParamsValue(pParams, "Action") = "Update_View" Then
				' Update_View does something only if an earlier Update_Table left the temp table,
				' so the two actions must run in that order.
				If ExistsTable(mSAFConnect, "tmpWRPayAccountRel") Then
					' Copies each saved IDWRPayAccount into the IDNotCountWRPayAccount column of
					' the row with the same ID.
					mSAFConnect.ExecuteSQL("UPDATE REL  SET IDNotCountWRPayAccount=T.IDWRPayAccount from WRPayAccountRel REL, tmpWRPayAccountRel T WHERE T.ID=REL.ID")
					' Rows that got no value from the temp table, or that lack a holdback, are
					' removed before the temp table is dropped.
					mSAFConnect.ExecuteSQL("DELETE FROM WRPayAccountRel WHERE IDNotCountWRPayAccount IS NULL OR IDWRPayHoldback IS NULL")
					' The OBJECT_ID existence check is SQL Server syntax.
					mSAFConnect.ExecuteSQL("IF OBJECT_ID (N'tmpWRPayAccountRel', N'U') IS NOT NULL DROP TABLE tmpWRPayAccountRel")
				End If
			End If
		End If

		If LastStrucChange <> 0 And LastStrucChange < 38421 And LastStrucChange >= 38268 Then
			If ParamsValue(pParams, "Action") = "Update_Table" Then
				' In this range only Update_Table does anything: it deletes rows missing either
				' link id.
				mSAFConnect.ExecuteSQL("DELETE FROM WRPayAccountRel WHERE IDWRPayHoldback IS NULL OR IDNotCountWRPayAccount IS NULL")
			End If
		End If

		' Runs for every action and every LastStrucChange value, after any migration SQL above.
		mData.Execute("UpdateTableStruc", pParams, 0)

		Return vRet

	End Function

	''' <summary>
	''' When no params are given, a new set is created, and a non-zero pID is stored under "ID". A
	''' pID passed together with existing params is ignored.
	''' </summary>
	Private Function SAFObjectExecute(ByVal name As String, Optional ByRef params As ISAFParams = Nothing, Optional ByVal pID As Integer = 0) As Object Implements ISAFObject.Execute
		If params Is Nothing Then
			params = mSAFConnect.Parent.newISAFParams
			If (pID <> 0) Then
				ParamsValue(params, "ID", "1") = pID
			End If
		End If

		' Only "UpdateTableStruc" is handled here; every other command goes straight to mData.
		Select Case name
			Case "UpdateTableStruc"
				SAFObjectExecute = UpdateTableStruc(params)

			Case Else
				SAFObjectExecute = mData.Execute(name, params, 0)
		End Select
	End Function

	''' <summary>
	''' Defines the schema on mData. The fields are an auto-increment primary ID, two required and
	''' indexed integer link ids, and two object fields that load the linked WRPAYACCOUNT and
	''' WRPAYHOLDBACK records. The collection is cleared first, so calling this again does not
	''' duplicate fields.
	''' </summary>
	Private Sub InitFields()
		Dim newField As ISAFField
		Dim newFields As ISAFFields

		newFields = mData.Fields
		newFields.Clear()

		newField = newFields.newField
		With newField
			.Name = "ID"
			.FType = dtINTEGER
			.Attributes(isaRequired) = True
			.Attributes(isaAutoIncrement) = True
			.IndexType = PRIMARY
		End With : newFields.Add(newField)

		newField = newFields.newField
		With newField
			.Name = "SYS_FLAGS"
			.FType = dtBOOLEAN
			.Attributes(isaAutoIncrement) = True
		End With : newFields.Add(newField)

		newField = newFields.newField
		With newField
			.Name = "IDNOTCOUNTWRPAYACCOUNT"
			.FType = dtINTEGER
			.Attributes(isaAutoIncrement) = True
			.Attributes(isaNotNull) = True
			.IndexType = SECONDARY
		End With : newFields.Add(newField)

		newField = newFields.newField
		With newField
			.Name = "IDWRPAYHOLDBACK"
			.FType = dtINTEGER
			.Attributes(isaAutoIncrement) = True
			.Attributes(isaNotNull) = True
			.IndexType = SECONDARY
		End With : newFields.Add(newField)

		' The link property pairs the linked object's ID with this row's IDNOTCOUNTWRPAYACCOUNT
		' column, which the "ID=<?>" query uses.
		newField = newFields.newField
		With newField
			.Name = "NOTCOUNTWRPAYACCOUNT"
			.FType = dtOBJECT
			.LinkObject = "WRPAYACCOUNT"
			.LinkAttributes = laStrongRelation
			.LinkQuery = "ID=<?>"
			With .LinkProperty
				.Name = "ID"
				.Value = "IDNOTCOUNTWRPAYACCOUNT"
			End With
		End With : newFields.Add(newField)

		newField = newFields.newField
		With newField
			.Name = "WRPAYHOLDBACK"
			.FType = dtOBJECT
			.LinkObject = "WRPAYHOLDBACK"
			.LinkAttributes = laStrongRelation
			.LinkQuery = "ID=<?>"
			With .LinkProperty
				.Name = "ID"
				.Value = "IDWRPAYHOLDBACK"
			End With
		End With : newFields.Add(newField)

		' The default query loads every row of the table.
		mData.Query = "SELECT * FROM WRPAYACCOUNTREL"
	End Sub

	Private ReadOnly Property SAFType() As String Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.SAFType
		Get
			SAFType = "WRPayAccountRel"
		End Get
	End Property

	''' <summary>
	''' This and the plain forwarding members that follow dereference mData, so they throw
	''' NullReferenceException if SAFConnect has not been set.
	''' </summary>
	Private Function ISAFObject_Init() As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Init
		ISAFObject_Init = mData.Init
	End Function

	Private Function ISAFObject_AddNew() As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.AddNew
		ISAFObject_AddNew = mData.AddNew
	End Function

	Private Function ISAFObject_Update() As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Update
		ISAFObject_Update = mData.Update
	End Function

	Private Function ISAFObject_CancelUpdate() As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.CancelUpdate
		ISAFObject_CancelUpdate = mData.CancelUpdate
	End Function

	Private Function ISAFObject_Delete() As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Delete
		ISAFObject_Delete = mData.Delete
	End Function

	Private Function ISAFObject_Move(ByVal off As Integer, Optional ByVal start As Object = Nothing) As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Move
		ISAFObject_Move = mData.Move(off, start)
	End Function

	Private Function ISAFObject_FirstRec() As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.FirstRec
		ISAFObject_FirstRec = mData.FirstRec
	End Function

	Private Function ISAFObject_LastRec() As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.LastRec
		ISAFObject_LastRec = mData.LastRec
	End Function

	Private Function ISAFObject_PrevRec() As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.PrevRec
		ISAFObject_PrevRec = mData.PrevRec
	End Function

	Private Function ISAFObject_NextRec() As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.NextRec
		ISAFObject_NextRec = mData.NextRec
	End Function

	Private ReadOnly Property ISAFObject_Count() As Integer Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Count
		Get
			ISAFObject_Count = mData.Count

		End Get
	End Property

	Private Function ISAFObject_Requery(Optional ByVal memberQuery As Boolean = True, Optional ByVal deep As Boolean = False, Optional ByVal localQuery As Boolean = False) As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Requery
		ISAFObject_Requery = mData.Requery(memberQuery, deep, localQuery)
	End Function

	Private Function ISAFObject_Find(ByVal vFind As String, Optional ByVal direction As Mellaria.SAF.SAFTypeLibNET.SAFFindDirectionEnum = Mellaria.SAF.SAFTypeLibNET.SAFFindDirectionEnum.sfdAll) As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Find
		ISAFObject_Find = mData.Find(vFind, direction)
	End Function

	Private Function ISAFObject_ChangeStructure(ByVal newFields As Mellaria.SAF.SAFTypeLibNET.ISAFFields) As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.ChangeStructure
		ISAFObject_ChangeStructure = mData.ChangeStructure(newFields)
	End Function

	Private ReadOnly Property ISAFObject_LinkProperty() As Mellaria.SAF.SAFTypeLibNET.ISAFProperty Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.LinkProperty
		Get
			ISAFObject_LinkProperty = mData.LinkProperty
		End Get
	End Property

	Private Function ISAFObject_GetRows(Optional ByVal rows As Integer = -1, Optional ByVal start As Object = Nothing, Optional ByVal fields As Object = Nothing, Optional ByVal includeBookmarks As Boolean = True) As Object Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.GetRows
		ISAFObject_GetRows = mData.GetRows(rows, start, fields, includeBookmarks)
	End Function

	Private ReadOnly Property ISAFObject_Fields() As Mellaria.SAF.SAFTypeLibNET.ISAFFields Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Fields
		Get
			ISAFObject_Fields = mData.Fields
		End Get
	End Property

	Private Sub let_Field(ByVal pIndex As String, ByVal pValue As Object) Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.let_Field
		Field(pIndex) = pValue
	End Sub

	''' <summary>
	''' The setter has three paths. Non-string object references use a property assignment. A dotted
	''' name sets a field on a linked object. Any other name goes through let_Field.
	''' </summary>
	Private Property Field(ByVal pIndex As String) As Object Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Field
		Get
			Field = mData.Field(pIndex)
		End Get
		Set(ByVal Value As Object)
			' IsReference is also true for strings, so strings are excluded here and handled as
			' plain values.
			If IsReference(Value) AndAlso Not TypeOf Value Is String Then
				mData.Field(pIndex) = Value
			ElseIf InStr(1, pIndex, ".") > 0 Then
				' isaObjectBubble is switched on for mData before the linked object is changed.
				mData.let_Attributes(isaObjectBubble, True)
				Dim I As Integer = InStr(1, pIndex, ".")
				Dim lObject As ISAFObject
				lObject = mData.Field(Left(pIndex, I - 1))
				lObject.Field(Mid(pIndex, I + 1)) = Value
			Else
				mData.let_Field(pIndex, Value)
			End If
		End Set
	End Property

	Private Property ISAFObject_Order() As String Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Order
		Get
			ISAFObject_Order = mData.Order
		End Get
		Set(ByVal value As String)
			mData.Order = value
		End Set
	End Property

	Private Property ISAFObject_Filter() As String Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Filter
		Get
			ISAFObject_Filter = mData.Filter
		End Get
		Set(ByVal Value As String)
			mData.Filter = Value
		End Set
	End Property

	Private Property ISAFObject_Query() As String Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Query
		Get
			ISAFObject_Query = mData.Query
		End Get
		Set(ByVal Value As String)
			mData.Query = Value
		End Set
	End Property

	Private ReadOnly Property ISAFObject_BOF() As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.BOF
		Get
			ISAFObject_BOF = mData.BOF
		End Get
	End Property

	Private ReadOnly Property ISAFObject_EOF() As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.EOF
		Get
			ISAFObject_EOF = mData.EOF

		End Get
	End Property

	''' <summary>
	''' A failed check saves mData's error description for later reads. Otherwise the result is
	''' True, whether or not the cursor is at EOF.
	''' </summary>
	Private ReadOnly Property ISAFObject_IsValid() As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.IsValid
		Get
			ISAFObject_IsValid = mData.IsValid
			If Not ISAFObject_IsValid Then
				mErrorDescription = mData.Attributes(isaErrorDescription)
				Return False
			ElseIf mData.EOF Then
				Return True
			Else
				Return ISAFObject_IsValid
			End If
		End Get
	End Property

	Private Property ISAFObject_Bookmark() As Object Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Bookmark
		Get
			ISAFObject_Bookmark = mData.Bookmark
		End Get
		Set(ByVal Value As Object)
			mData.Bookmark = Value
		End Set
	End Property

	Private Sub let_Attributes(ByVal pIndex As Mellaria.SAF.SAFTypeLibNET.ISAFObjectAttributeEnum, ByVal pValue As Object) Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.let_Attributes
		Attributes(pIndex) = pValue
	End Sub

	''' <summary>
	''' Four attributes are answered here and the rest come from mData. The setter splits object
	''' references from plain values in the same way as Field.
	''' </summary>
	Private Property Attributes(ByVal index As Mellaria.SAF.SAFTypeLibNET.ISAFObjectAttributeEnum) As Object Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Attributes
		Get
			Dim params As ISAFParams
			Select Case index

				' Builds a new params set on each read to describe the indexes: clustered and
				' primary on ID, plus one single-field index for each link id.
				Case isaLinkToBuild

					params = mSAFConnect.Parent.newISAFParams
					ParamsValue(params, "Clustered") = "ID"
					ParamsValue(params, "Primary") = "ID"
					ParamsValue(params, "I_WRPayAccountRel_IDNOTCOUNTWRPAYACCO", "Field_1") = "IDNOTCOUNTWRPAYACCOUNT"
					ParamsValue(params, "I_WRPayAccountRel_IDWRPAYHOLDBACK", "Field_1") = "IDWRPAYHOLDBACK"
					Return params

				Case isaErrorDescription
					Return mErrorDescription

				Case isaEditable
					Return False 'isaEditable no deve essere impostato da BL

				' Always reported as False, whatever mData holds.
				Case isaNamesInFields
					Return False
				Case Else
					Return mData.Attributes(index)
			End Select
		End Get
		Set(ByVal Value As Object)
			If IsReference(Value) AndAlso Not TypeOf Value Is String Then
				mData.Attributes(index) = Value
			Else
				mData.let_Attributes(index, Value)
			End If
		End Set
	End Property

	Private Property ISAFObject_Tag() As Object Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Tag
		Get
			ISAFObject_Tag = mData.Tag
		End Get
		Set(ByVal Value As Object)
			mData.Tag = Value
		End Set
	End Property

	''' <summary>
	''' The inner object is created, linked to this wrapper and given its fields only on the first
	''' assignment. Later assignments replace mSAFConnect but do not update mData.SAFConnect.
	''' </summary>
	Private Property ISAFObject_SAFConnect() As Mellaria.SAF.SAFTypeLibNET.ISAFConnect Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.SAFConnect
		Get
			ISAFObject_SAFConnect = mSAFConnect
		End Get
		Set(ByVal Value As Mellaria.SAF.SAFTypeLibNET.ISAFConnect)
			mSAFConnect = Value
			If mData Is Nothing Then
				' Parent and SAFConnect are set on the new inner object before InitFields adds the
				' fields.
				mData = mSAFConnect.GetISAFObjectImpl
				mData.Parent = Me
				mData.SAFConnect = mSAFConnect
				InitFields()
			End If
		End Set
	End Property

	Private Property ISAFObject_Parent() As Mellaria.SAF.SAFTypeLibNET.ISAFObject Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Parent
		Get
			ISAFObject_Parent = mParent
		End Get
		Set(ByVal Value As Mellaria.SAF.SAFTypeLibNET.ISAFObject)
			mParent = Value
		End Set
	End Property


End Class
