' Defines a COM-visible business object for pay holdback records that wraps an inner ISAFObject
' obtained from the connection and passes most ISAFObject calls to it unchanged. SAFConnect must
' be assigned first. That setter creates the inner object, points its Parent back here and runs
' InitFields, which declares every column and link of the WRPAYHOLDBACK table and sets its query;
' calls made before that reach a Nothing inner object. Beyond passing calls through, the class
' validates Code and fills DXCode, ExportCode, TS and SYS_FLAGS before saving. It also handles two
' Execute commands itself and answers selected attributes: key definitions, dependent member
' tables and the error text that IsValid and Update share. Option Compare Text makes every string
' comparison here case-insensitive, including the Execute command names and the empty-string
' checks.
Option Compare Text
Option Explicit On

Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.ParserLib
Imports Mellaria.SAF.ServFunctions.SAFServFunctions

''' <summary>
''' ComDefaultInterface exposes ISAFObject as the COM interface, and ClassInterfaceType.None means
''' no class interface is generated, so COM clients reach this object only through ISAFObject; the
''' private ISAFObject_ members are the implementations they call.
''' </summary>
<System.Runtime.InteropServices.ComVisible(True), System.Runtime.InteropServices.ProgId("WRPayHoldback_NET.WRPayHoldback"), System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.None), System.Runtime.InteropServices.ComDefaultInterfaceAttribute(GetType(ISAFObject))> Public Class WRPayHoldback
	Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject

	''' <summary>
	''' Connection set through the SAFConnect property; its Parent also supplies translations and
	''' new parameter sets, and it answers options, audit settings and log writes.
	''' </summary>
	Private mSAFConnect As Mellaria.SAF.SAFTypeLibNET.ISAFConnect
	''' <summary>
	''' Inner generic object that holds the records and field definitions; created once in the
	''' SAFConnect setter and the target of most forwarded calls.
	''' </summary>
	Private mData As Mellaria.SAF.SAFTypeLibNET.ISAFObject
	''' <summary>
	''' Stored and returned by the Parent property only; the inner object's Parent is this wrapper,
	''' not this value.
	''' </summary>
	Private mParent As Mellaria.SAF.SAFTypeLibNET.ISAFObject
	
	''' <summary>
	''' Last validation or update error produced in this class, read back through the
	''' ErrorDescription attribute; nothing here resets it when a later check passes.
	''' </summary>
	Private mErrorDescription As String = ""

	''' <summary>
	''' Defers first to the inner object's validity and copies its error text, so the
	''' ErrorDescription attribute of this wrapper reports it. With no current record (EOF) there is
	''' nothing to check, so the object counts as valid. Otherwise Code must be neither DBNull nor
	''' empty. The message is the translated field name followed by the translated must-have-a-value
	''' text.
	''' </summary>
	Private ReadOnly Property ISAFObject_IsValid() As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.IsValid
		Get
			If Not mData.IsValid Then
				mErrorDescription = mData.Attributes(ISAFObjectAttributeEnum.SAFObjectAttributeErrorDescription)
				Return False
			End If
			If mData.EOF Then
				Return True
			End If

			' OrElse short-circuits, so CStr never runs on a DBNull value, which would throw.
			If IsDBNull(mData.Field("Code")) OrElse CStr(mData.Field("Code")) = "" Then
				mErrorDescription = mSAFConnect.Parent.Translate("Code", SAFLanguageEnum.SAFLanguageSysCurrent, SAFLanguageEnum.SAFLanguageENG) _
									& mSAFConnect.Parent.Translate("Err_MustHaveAValue", SAFLanguageEnum.SAFLanguageSysCurrent, SAFLanguageEnum.SAFLanguageENG)
				Return False
			End If

			Return True
		End Get
	End Property

	''' <summary>
	''' Handles the UpdateTableStruc command. When Action is Update_View it creates two helper
	''' views, and in every case it then passes the same parameters on to the inner object's own
	''' UpdateTableStruc. The function has no declared return type and never assigns a result, so
	''' Execute returns Nothing for this command.
	''' </summary>
	Function UpdateTableStruc(ByRef pParams As Mellaria.SAF.SAFParamsTypeLib.ISAFParams)

		Dim LastChange As Integer
		Dim vParams As Mellaria.SAF.SAFParamsTypeLib.ISAFParams

		LastChange = mSAFConnect.GetOption(0, "Database", "LastStrucChange", 0, False)

		If ParamsValue(pParams, "Action") = "Update_View" Then

			' C_WHoldbackSort gives each holdback a level from 1 to 4. The level depends on how
			' long a chain of WRPayHoldbackRel rows starts with it as IDNotCountHoldback, where
			' each step follows IDWRPayHoldback to the next row's IDNotCountHoldback: 1 means no
			' such row, 2 a one-step chain only, 3 two steps, 4 three or more. Each NOT EXISTS
			' rules out the longer chain, so each ID lands on one level. Example, with rows as
			' (IDWRPayHoldback, IDNotCountHoldback): (B, A) and (C, B) give C level 1, B level 2
			' and A level 3.
			vParams = mSAFConnect.Parent.newISAFParams()
			ParamsValue(vParams, "Name") = "C_WHoldbackSort"
			' TOP 1000 caps the view at 1000 rows. DISTINCT and UNION collapse the repeated rows
			' that several matching relation rows produce into one row per holdback and level.
			ParamsValue(vParams, "Select") = "SELECT DISTINCT TOP 1000 A.ID, A.Name, A.OCount " _
				& "FROM (SELECT H.ID, H.Name, 1 AS OCount FROM WRPayHoldback H WHERE NOT EXISTS (SELECT * FROM WRPayHoldbackRel RR WHERE H.ID=RR.IDNotCountHoldback) " _
				& "UNION SELECT H.ID, H.Name, 2 AS OCount FROM WRPayHoldback H INNER JOIN WRPayHoldbackRel R ON H.ID=R.IDNotCountHoldback WHERE NOT EXISTS(SELECT * FROM (WRPayHoldback HH INNER JOIN WRPayHoldbackRel RR ON HH.ID=RR.IDNotCountHoldback) INNER JOIN WRPayHoldbackRel RR2 ON RR.IDWRPayHoldback=RR2.IDNotCountHoldback WHERE H.ID=HH.ID) " _
				& "UNION SELECT H.ID, H.Name, 3 AS OCount FROM (WRPayHoldback H INNER JOIN WRPayHoldbackRel R ON H.ID=R.IDNotCountHoldback) INNER JOIN WRPayHoldbackRel R2 ON R.IDWRPayHoldback=R2.IDNotCountHoldback WHERE NOT EXISTS(SELECT * FROM ((WRPayHoldback HH INNER JOIN WRPayHoldbackRel RR ON HH.ID=RR.IDNotCountHoldback) INNER JOIN WRPayHoldbackRel RR2 ON RR.IDWRPayHoldback=RR2.IDNotCountHoldback) INNER JOIN WRPayHoldbackRel RR3 ON RR2.IDWRPayHoldback=RR3.IDNotCountHoldback WHERE H.ID=HH.ID) " _
				& "UNION SELECT H.ID, H.Name, 4 AS OCount FROM ((WRPayHoldback H INNER JOIN WRPayHoldbackRel REL ON H.ID=REL.IDNotCountHoldback) INNER JOIN WRPayHoldbackRel REL2 ON REL.IDWRPayHoldback=REL2.IDNotCountHoldback) INNER JOIN WRPayHoldbackRel REL3 ON REL2.IDWRPayHoldback=REL3.IDNotCountHoldback) A ORDER BY A.OCount"
			' The view is built through the connection's CreateView command from the Name and
			' Select parameters. It has to exist before C_WHoldbackList, whose query reads from
			' it.
			mSAFConnect.Execute("CreateView", vParams)
			vParams = Nothing
										
			' C_WHoldbackList joins each sorted holdback Q, taken as IDNotCountHoldback, to the
			' holdbacks H it points at through IDWRPayHoldback, giving one row per relation. The
			' left joins keep a level-1 holdback with no relation as a single row with empty
			' NotCountID and NotCountName. Rows are ordered by level, then by Q's name, then by
			' H's name.
			vParams = mSAFConnect.Parent.newISAFParams()
			ParamsValue(vParams, "Name") = "C_WHoldbackList"
			ParamsValue(vParams, "Select") = "select top 1000 H.ID as NotCountID, H.Name as NotCountName, Q.ID, Q.Name, Q.OCount as LevelNo " _
				& "from (C_WHoldbackSort Q left join WRPayHoldbackRel REL on Q.ID=REL.IDNotCountHoldback) " _
				& "left join WRPayHoldback H on H.ID=REL.IDWRPayHoldback order by Q.OCount, Q.Name, H.Name"
			mSAFConnect.Execute("CreateView", vParams)
			vParams = Nothing

		End If

		' Runs for every Action, after the views when they were requested, so the inner object
		' applies its own structure update with the unchanged parameters.
		mData.Execute("UpdateTableStruc", pParams)

	End Function

	''' <summary>
	''' Handles the AggregateRecords command. Each entry under the ID parameter is read as an
	''' integer target ID. Zero is skipped, because comparing an Integer with Nothing compares it
	''' with 0. The result is True when any AggrRec call reports True; otherwise it stays Nothing,
	''' since this untyped function is never set to False.
	''' </summary>
	Function AggregateRecords(ByRef Params As Mellaria.SAF.SAFParamsTypeLib.ISAFParams)
		Dim TargetID As Integer
		Dim SRec As Mellaria.SAF.SAFTypeLibNET.ISAFObject
		Dim SParams As Mellaria.SAF.SAFParamsTypeLib.ISAFParams

		For Each SParams In ParamsObject(Params, "ID")
			TargetID = ParamsValue(SParams, "")
			If TargetID <> Nothing Then
				If AggrRec(mData, TargetID, Params) Then AggregateRecords = True
			End If
		Next SParams

		' Writes an aggregate-update log entry only when the audit level returned for REGISTER on
		' this type equals 4. The logged record is the one named by the TargetID parameter. Val
		' turns a missing or non-numeric value into 0, and no entry is written when the Code
		' lookup returns no row.
		If mSAFConnect.GetAudit(0, "REGISTER", ISAFObject_SAFType, 0, 4) = 4 Then
			SRec = mSAFConnect.Parent.InitObject("SELECT Code FROM " & ISAFObject_SAFType & " WHERE ID=" & Val(ParamsValue(Params, "TargetID")), "", "", "", SAFRecordSetType.SAFRecordSetStatic)
			If Not SRec.EOF Then
				mSAFConnect.WriteLog(LogActionEnum.SAFLogAggrUpdate, ISAFObject_SAFType, ParamsValue(Params, "TargetID"), ISAFObject_SAFType & " Aggregated/Updated", CStr(SRec.Field("Code")), 0)
			End If
			SRec = Nothing
		End If

	End Function


	''' <summary>
	''' Entry point for named commands. When the caller passes no parameter set, a new one is
	''' created, and a nonzero pID is stored in it under ID with sub-key 1. Because params is ByRef,
	''' the caller's variable receives the new set. Any name other than the two handled here goes to
	''' the inner object unchanged.
	''' </summary>
	Private Function ISAFObject_Execute(ByVal name As String, Optional ByRef params As Mellaria.SAF.SAFParamsTypeLib.ISAFParams = Nothing, Optional ByVal pID As Integer = 0) As Object Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Execute
		If params Is Nothing Then
			params = mSAFConnect.Parent.newISAFParams
			If pID <> Nothing Then	ParamsValue(params, "ID", "1") = pID
		End If
		Select Case name
			Case "AggregateRecords"
				Return AggregateRecords(params)
			Case "UpdateTableStruc"
				Return UpdateTableStruc(params)
		End Select
		Return mData.Execute(name, params)
	End Function

	''' <summary>
	''' Builds the inner object's column and link list from scratch. Clear comes first so that a
	''' repeated call does not add duplicate definitions. The index types set here mirror the
	''' KeyDefinition attribute, so a change on one side needs the same change on the other. Plain
	''' value fields come first, then integer foreign keys, then SAFObject link fields that resolve
	''' related records through those keys.
	''' </summary>
	Private Sub InitFields()
		Dim Fields As Mellaria.SAF.SAFTypeLibNET.ISAFFields = mData.Fields
		Dim Field As Mellaria.SAF.SAFTypeLibNET.ISAFField

		Fields.Clear()
		' ID is the system key with a unique index; the collection links below bind their
		' IDWRPAYHOLDBACK column to it.
		Field = Fields.newField
		With Field
			.Name = "ID"
			.FType = SAFDataType.SAFInteger
			.Attributes(SAFFieldAttributeEnum.SAFFieldAttributeSysField) = True
			.Attributes(SAFFieldAttributeEnum.SAFFieldAttributeKeyField) = True
			.IndexType = IndexTypeEnum.SAFIndexUnique
		End With
		Fields.Add(Field)

		' SYS_FLAGS is a numeric bit set; Update clears its 256 bit on every save.
		Field = Fields.newField
		With Field
			.Name = "SYS_FLAGS"
			.FType = SAFDataType.SAFNumeric
			.Attributes(SAFFieldAttributeEnum.SAFFieldAttributeKeyField) = True 'Server
		End With
		Fields.Add(Field)

		Field = Fields.newField
		With Field
			.Name = "RECORD_STATE"
			.FType = SAFDataType.SAFString
			.Size = 1
			.Attributes(SAFFieldAttributeEnum.SAFFieldAttributeTemporary) = True 'Server
		End With
		Fields.Add(Field)

		Field = Fields.newField
		With Field
			.Name = "ACCOUNTREGISTERS"
			.FType = SAFDataType.SAFBoolean
			.Attributes(SAFFieldAttributeEnum.SAFFieldAttributeTemporary) = True 'Server
		End With
		Fields.Add(Field)

		' CODE is the field IsValid requires. Its unique index is repeated as U_WRPayHoldback_CODE
		' in the key definitions.
		Field = Fields.newField
		With Field
			.Name = "CODE"
			.FType = SAFDataType.SAFString
			.Size = 127
			.Attributes(SAFFieldAttributeEnum.SAFFieldAttributeAuditable) = True
			.Attributes(SAFFieldAttributeEnum.SAFFieldAttributeTemporary) = True 'Server
			.IndexType = IndexTypeEnum.SAFIndexUniqueNC
		End With
		Fields.Add(Field)

		' DXCODE also has a unique index. Update generates it when it is empty, or copies CODE
		' into it when the UpdateRegisterXML user option is on.
		Field = Fields.newField
		With Field
			.Name = "DXCODE"
			.FType = SAFDataType.SAFString
			.Size = 127
			.Attributes(SAFFieldAttributeEnum.SAFFieldAttributeAuditable) = True
			.Attributes(SAFFieldAttributeEnum.SAFFieldAttributeTemporary) = True 'Server
			.IndexType = IndexTypeEnum.SAFIndexUniqueNC
		End With
		Fields.Add(Field)

		Field = Fields.newField
		With Field
			.Name = "EXPORTCODE"
			.FType = SAFDataType.SAFString
			.Size = 127
			.Attributes(SAFFieldAttributeEnum.SAFFieldAttributeAuditable) = True
			.Attributes(SAFFieldAttributeEnum.SAFFieldAttributeTemporary) = True 'Server
		End With
		Fields.Add(Field)

		Field = Fields.newField
		With Field
			.Name = "ISDEFAULT"
			.FType = SAFDataType.SAFBoolean
			.Attributes(SAFFieldAttributeEnum.SAFFieldAttributeTemporary) = True 'Server
		End With
		Fields.Add(Field)

		Field = Fields.newField
		With Field
			.Name = "MINVALUE"
			.FType = SAFDataType.SAFCurrency
			.Attributes(SAFFieldAttributeEnum.SAFFieldAttributeTemporary) = True 'Server
		End With
		Fields.Add(Field)

		Field = Fields.newField
		With Field
			.Name = "NAME"
			.FType = SAFDataType.SAFString
			.Size = 127
			.Attributes(SAFFieldAttributeEnum.SAFFieldAttributeAuditable) = True
			.Attributes(SAFFieldAttributeEnum.SAFFieldAttributeTemporary) = True 'Server
			.IndexType = IndexTypeEnum.SAFIndexIndexed
		End With
		Fields.Add(Field)

		Field = Fields.newField
		With Field
			.Name = "NOTSAVEWORKTIME"
			.FType = SAFDataType.SAFBoolean
			.Attributes(SAFFieldAttributeEnum.SAFFieldAttributeTemporary) = True 'Server
		End With
		Fields.Add(Field)

		Field = Fields.newField
		With Field
			.Name = "SAFINDEX"
			.FType = SAFDataType.SAFString
			.Size = 127
			.Attributes(SAFFieldAttributeEnum.SAFFieldAttributeAuditable) = True
			.Attributes(SAFFieldAttributeEnum.SAFFieldAttributeTemporary) = True 'Server
		End With
		Fields.Add(Field)

		Field = Fields.newField
		With Field
			.Name = "TAXPERCENT"
			.FType = SAFDataType.SAFCurrency
			.Attributes(SAFFieldAttributeEnum.SAFFieldAttributeTemporary) = True 'Server
		End With
		Fields.Add(Field)

		' TS is stamped with the current time by Update on every save.
		Field = Fields.newField
		With Field
			.Name = "TS"
			.FType = SAFDataType.SAFDateTime
			.Attributes(SAFFieldAttributeEnum.SAFFieldAttributeKeyField) = True
		End With
		Fields.Add(Field)

		Field = Fields.newField
		With Field
			.Name = "TSDTYPE"
			.FType = SAFDataType.SAFString
			.Size = 10
			.Attributes(SAFFieldAttributeEnum.SAFFieldAttributeTemporary) = True 'Server
		End With
		Fields.Add(Field)

		Field = Fields.newField
		With Field
			.Name = "TYPE"
			.FType = SAFDataType.SAFString
			.Size = 127
			.Attributes(SAFFieldAttributeEnum.SAFFieldAttributeAuditable) = True
			.Attributes(SAFFieldAttributeEnum.SAFFieldAttributeTemporary) = True 'Server
		End With
		Fields.Add(Field)

		' This and the following ID columns hold foreign keys, and each has a matching SAFObject
		' link field further down that looks up the related record by it.
		Field = Fields.newField
		With Field
			.Name = "IDGAREGISTER1"
			.FType = SAFDataType.SAFInteger
			.Attributes(SAFFieldAttributeEnum.SAFFieldAttributeKeyField) = True
			.Attributes(SAFFieldAttributeEnum.SAFFieldAttributeHTML) = True
		End With
		Fields.Add(Field)

		Field = Fields.newField
		With Field
			.Name = "IDGAREGISTER2"
			.FType = SAFDataType.SAFInteger
			.Attributes(SAFFieldAttributeEnum.SAFFieldAttributeKeyField) = True
			.Attributes(SAFFieldAttributeEnum.SAFFieldAttributeHTML) = True
		End With
		Fields.Add(Field)

		Field = Fields.newField
		With Field
			.Name = "IDGAREGISTER3"
			.FType = SAFDataType.SAFInteger
			.Attributes(SAFFieldAttributeEnum.SAFFieldAttributeKeyField) = True
			.Attributes(SAFFieldAttributeEnum.SAFFieldAttributeHTML) = True
		End With
		Fields.Add(Field)

		Field = Fields.newField
		With Field
			.Name = "IDGAREGISTER4"
			.FType = SAFDataType.SAFInteger
			.Attributes(SAFFieldAttributeEnum.SAFFieldAttributeKeyField) = True
			.Attributes(SAFFieldAttributeEnum.SAFFieldAttributeHTML) = True
		End With
		Fields.Add(Field)

		Field = Fields.newField
		With Field
			.Name = "IDGAREGISTER5"
			.FType = SAFDataType.SAFInteger
			.Attributes(SAFFieldAttributeEnum.SAFFieldAttributeKeyField) = True
			.Attributes(SAFFieldAttributeEnum.SAFFieldAttributeHTML) = True
		End With
		Fields.Add(Field)

		Field = Fields.newField
		With Field
			.Name = "IDGBREGISTER1"
			.FType = SAFDataType.SAFInteger
			.Attributes(SAFFieldAttributeEnum.SAFFieldAttributeKeyField) = True
			.Attributes(SAFFieldAttributeEnum.SAFFieldAttributeHTML) = True
		End With
		Fields.Add(Field)

		Field = Fields.newField
		With Field
			.Name = "IDGBREGISTER2"
			.FType = SAFDataType.SAFInteger
			.Attributes(SAFFieldAttributeEnum.SAFFieldAttributeKeyField) = True
			.Attributes(SAFFieldAttributeEnum.SAFFieldAttributeHTML) = True
		End With
		Fields.Add(Field)

		Field = Fields.newField
		With Field
			.Name = "IDGBREGISTER3"
			.FType = SAFDataType.SAFInteger
			.Attributes(SAFFieldAttributeEnum.SAFFieldAttributeKeyField) = True
			.Attributes(SAFFieldAttributeEnum.SAFFieldAttributeHTML) = True
		End With
		Fields.Add(Field)

		Field = Fields.newField
		With Field
			.Name = "IDGBREGISTER4"
			.FType = SAFDataType.SAFInteger
			.Attributes(SAFFieldAttributeEnum.SAFFieldAttributeKeyField) = True
			.Attributes(SAFFieldAttributeEnum.SAFFieldAttributeHTML) = True
		End With
		Fields.Add(Field)

		Field = Fields.newField
		With Field
			.Name = "IDGBREGISTER5"
			.FType = SAFDataType.SAFInteger
			.Attributes(SAFFieldAttributeEnum.SAFFieldAttributeKeyField) = True
			.Attributes(SAFFieldAttributeEnum.SAFFieldAttributeHTML) = True
		End With
		Fields.Add(Field)

		Field = Fields.newField
		With Field
			.Name = "IDWORKER"
			.FType = SAFDataType.SAFInteger
			.Attributes(SAFFieldAttributeEnum.SAFFieldAttributeKeyField) = True
			.Attributes(SAFFieldAttributeEnum.SAFFieldAttributeHTML) = True
		End With
		Fields.Add(Field)

		Field = Fields.newField
		With Field
			.Name = "IDGRCOMPANY"
			.FType = SAFDataType.SAFInteger
			.Attributes(SAFFieldAttributeEnum.SAFFieldAttributeKeyField) = True
			.Attributes(SAFFieldAttributeEnum.SAFFieldAttributeHTML) = True
			.IndexType = IndexTypeEnum.SAFIndexIndexed
		End With
		Fields.Add(Field)

		Field = Fields.newField
		With Field
			.Name = "IDGRPROJECT"
			.FType = SAFDataType.SAFInteger
			.Attributes(SAFFieldAttributeEnum.SAFFieldAttributeKeyField) = True
			.Attributes(SAFFieldAttributeEnum.SAFFieldAttributeHTML) = True
		End With
		Fields.Add(Field)

		Field = Fields.newField
		With Field
			.Name = "IDGRDEPARTMENT"
			.FType = SAFDataType.SAFInteger
			.Attributes(SAFFieldAttributeEnum.SAFFieldAttributeKeyField) = True
			.Attributes(SAFFieldAttributeEnum.SAFFieldAttributeHTML) = True
		End With
		Fields.Add(Field)

		Field = Fields.newField
		With Field
			.Name = "IDDRSTORE"
			.FType = SAFDataType.SAFInteger
			.Attributes(SAFFieldAttributeEnum.SAFFieldAttributeKeyField) = True
			.Attributes(SAFFieldAttributeEnum.SAFFieldAttributeHTML) = True
		End With
		Fields.Add(Field)

		Field = Fields.newField
		With Field
			.Name = "IDGRARTICLE"
			.FType = SAFDataType.SAFInteger
			.Attributes(SAFFieldAttributeEnum.SAFFieldAttributeKeyField) = True
			.Attributes(SAFFieldAttributeEnum.SAFFieldAttributeHTML) = True
			.IndexType = IndexTypeEnum.SAFIndexIndexed
		End With
		Fields.Add(Field)

		Field = Fields.newField
		With Field
			.Name = "IDWRINCOME"
			.FType = SAFDataType.SAFInteger
			.Attributes(SAFFieldAttributeEnum.SAFFieldAttributeKeyField) = True
			.Attributes(SAFFieldAttributeEnum.SAFFieldAttributeHTML) = True
		End With
		Fields.Add(Field)

		Field = Fields.newField
		With Field
			.Name = "IDEXPENSEACCOUNT"
			.FType = SAFDataType.SAFInteger
			.Attributes(SAFFieldAttributeEnum.SAFFieldAttributeKeyField) = True
			.Attributes(SAFFieldAttributeEnum.SAFFieldAttributeHTML) = True
			.IndexType = IndexTypeEnum.SAFIndexIndexed
		End With
		Fields.Add(Field)

		Field = Fields.newField
		With Field
			.Name = "IDINTERIMACCOUNT"
			.FType = SAFDataType.SAFInteger
			.Attributes(SAFFieldAttributeEnum.SAFFieldAttributeKeyField) = True
			.Attributes(SAFFieldAttributeEnum.SAFFieldAttributeHTML) = True
			.IndexType = IndexTypeEnum.SAFIndexIndexed
		End With
		Fields.Add(Field)

		Field = Fields.newField
		With Field
			.Name = "IDBRACCOUNT"
			.FType = SAFDataType.SAFInteger
			.Attributes(SAFFieldAttributeEnum.SAFFieldAttributeKeyField) = True
			.Attributes(SAFFieldAttributeEnum.SAFFieldAttributeHTML) = True
			.IndexType = IndexTypeEnum.SAFIndexIndexed
		End With
		Fields.Add(Field)

		Field = Fields.newField
		With Field
			.Name = "IDHOURFORMULA"
			.FType = SAFDataType.SAFInteger
			.Attributes(SAFFieldAttributeEnum.SAFFieldAttributeKeyField) = True
			.Attributes(SAFFieldAttributeEnum.SAFFieldAttributeHTML) = True
		End With
		Fields.Add(Field)

		Field = Fields.newField
		With Field
			.Name = "IDWRFORMULA"
			.FType = SAFDataType.SAFInteger
			.Attributes(SAFFieldAttributeEnum.SAFFieldAttributeKeyField) = True
			.Attributes(SAFFieldAttributeEnum.SAFFieldAttributeHTML) = True
		End With
		Fields.Add(Field)

		Field = Fields.newField
		With Field
			.Name = "IDDAYFORMULA"
			.FType = SAFDataType.SAFInteger
			.Attributes(SAFFieldAttributeEnum.SAFFieldAttributeKeyField) = True
			.Attributes(SAFFieldAttributeEnum.SAFFieldAttributeHTML) = True
		End With
		Fields.Add(Field)

		' Collection links fetch all rows of the named table whose IDWRPAYHOLDBACK equals this
		' record's ID. LinkProperty pairs the remote column (Name) with the local field (Value),
		' the same two columns that LinkQuery compares. The other set links below repeat this
		' pattern.
		Field = Fields.newField
		With Field
			.Name = "WRPAYACCOUNTREL"
			.FType = SAFDataType.SAFObject
			.LinkObject = "WRPAYACCOUNTREL"
			.LinkAttributes = LinkAttributeEnum.SAFLinkObjectSetEachRowExists _
															Or LinkAttributeEnum.SAFLinkNoCascadeDelete _
															Or LinkAttributeEnum.SAFLinkMember
			.LinkQuery = "IDWRPAYHOLDBACK=<?>"
			.LinkProperty.Name = "IDWRPAYHOLDBACK"
			.LinkProperty.Value = "ID"
		End With
		Fields.Add(Field)

		' Single-record links run the other way: the remote ID is matched against the local
		' foreign-key field named in LinkProperty.Value, here IDGAREGISTER1.
		Field = Fields.newField
		With Field
			.Name = "GAREGISTER1"
			.FType = SAFDataType.SAFObject
			.LinkObject = "GAREGISTER1"
			.LinkAttributes = LinkAttributeEnum.SAFLinkCascadeSet
			.LinkQuery = "ID=<?>"
			.LinkProperty.Name = "ID"
			.LinkProperty.Value = "IDGAREGISTER1"
		End With
		Fields.Add(Field)

		Field = Fields.newField
		With Field
			.Name = "GAREGISTER2"
			.FType = SAFDataType.SAFObject
			.LinkObject = "GAREGISTER2"
			.LinkAttributes = LinkAttributeEnum.SAFLinkCascadeSet
			.LinkQuery = "ID=<?>"
			.LinkProperty.Name = "ID"
			.LinkProperty.Value = "IDGAREGISTER2"
		End With
		Fields.Add(Field)

		Field = Fields.newField
		With Field
			.Name = "GAREGISTER3"
			.FType = SAFDataType.SAFObject
			.LinkObject = "GAREGISTER3"
			.LinkAttributes = LinkAttributeEnum.SAFLinkCascadeSet
			.LinkQuery = "ID=<?>"
			.LinkProperty.Name = "ID"
			.LinkProperty.Value = "IDGAREGISTER3"
		End With
		Fields.Add(Field)

		Field = Fields.newField
		With Field
			.Name = "GAREGISTER4"
			.FType = SAFDataType.SAFObject
			.LinkObject = "GAREGISTER4"
			.LinkAttributes = LinkAttributeEnum.SAFLinkCascadeSet
			.LinkQuery = "ID=<?>"
			.LinkProperty.Name = "ID"
			.LinkProperty.Value = "IDGAREGISTER4"
		End With
		Fields.Add(Field)

		Field = Fields.newField
		With Field
			.Name = "GAREGISTER5"
			.FType = SAFDataType.SAFObject
			.LinkObject = "GAREGISTER5"
			.LinkAttributes = LinkAttributeEnum.SAFLinkCascadeSet
			.LinkQuery = "ID=<?>"
			.LinkProperty.Name = "ID"
			.LinkProperty.Value = "IDGAREGISTER5"
		End With
		Fields.Add(Field)

		Field = Fields.newField
		With Field
			.Name = "GBREGISTER1"
			.FType = SAFDataType.SAFObject
			.LinkObject = "GBREGISTER1"
			.LinkAttributes = LinkAttributeEnum.SAFLinkCascadeSet
			.LinkQuery = "ID=<?>"
			.LinkProperty.Name = "ID"
			.LinkProperty.Value = "IDGBREGISTER1"
		End With
		Fields.Add(Field)

		Field = Fields.newField
		With Field
			.Name = "GBREGISTER2"
			.FType = SAFDataType.SAFObject
			.LinkObject = "GBREGISTER2"
			.LinkAttributes = LinkAttributeEnum.SAFLinkCascadeSet
			.LinkQuery = "ID=<?>"
			.LinkProperty.Name = "ID"
			.LinkProperty.Value = "IDGBREGISTER2"
		End With
		Fields.Add(Field)

		Field = Fields.newField
		With Field
			.Name = "GBREGISTER3"
			.FType = SAFDataType.SAFObject
			.LinkObject = "GBREGISTER3"
			.LinkAttributes = LinkAttributeEnum.SAFLinkCascadeSet
			.LinkQuery = "ID=<?>"
			.LinkProperty.Name = "ID"
			.LinkProperty.Value = "IDGBREGISTER3"
		End With
		Fields.Add(Field)

		Field = Fields.newField
		With Field
			.Name = "GBREGISTER4"
			.FType = SAFDataType.SAFObject
			.LinkObject = "GBREGISTER4"
			.LinkAttributes = LinkAttributeEnum.SAFLinkCascadeSet
			.LinkQuery = "ID=<?>"
			.LinkProperty.Name = "ID"
			.LinkProperty.Value = "IDGBREGISTER4"
		End With
		Fields.Add(Field)

		Field = Fields.newField
		With Field
			.Name = "GBREGISTER5"
			.FType = SAFDataType.SAFObject
			.LinkObject = "GBREGISTER5"
			.LinkAttributes = LinkAttributeEnum.SAFLinkCascadeSet
			.LinkQuery = "ID=<?>"
			.LinkProperty.Name = "ID"
			.LinkProperty.Value = "IDGBREGISTER5"
		End With
		Fields.Add(Field)

		Field = Fields.newField
		With Field
			.Name = "WRPAYHOLDBACKCATREL"
			.FType = SAFDataType.SAFObject
			.LinkObject = "WRPAYHOLDBACKCATREL"
			.LinkAttributes = LinkAttributeEnum.SAFLinkObjectSetEachRowExists _
															Or LinkAttributeEnum.SAFLinkNoCascadeDelete _
															Or LinkAttributeEnum.SAFLinkMember
			.LinkQuery = "IDWRPAYHOLDBACK=<?>"
			.LinkProperty.Name = "IDWRPAYHOLDBACK"
			.LinkProperty.Value = "ID"
		End With
		Fields.Add(Field)

		Field = Fields.newField
		With Field
			.Name = "WRPAYHOLDBACKMIN"
			.FType = SAFDataType.SAFObject
			.LinkObject = "WRPAYHOLDBACKMIN"
			.LinkAttributes = LinkAttributeEnum.SAFLinkObjectSetEachRowExists _
															Or LinkAttributeEnum.SAFLinkNoCascadeDelete _
															Or LinkAttributeEnum.SAFLinkMember
			.LinkQuery = "IDWRPAYHOLDBACK=<?>"
			.LinkProperty.Name = "IDWRPAYHOLDBACK"
			.LinkProperty.Value = "ID"
		End With
		Fields.Add(Field)

		Field = Fields.newField
		With Field
			.Name = "WRPAYHOLDBACKROW"
			.FType = SAFDataType.SAFObject
			.LinkObject = "WRPAYHOLDBACKROW"
			.LinkAttributes = LinkAttributeEnum.SAFLinkObjectSetEachRowExists _
															Or LinkAttributeEnum.SAFLinkNoCascadeDelete _
															Or LinkAttributeEnum.SAFLinkMember
			.LinkQuery = "IDWRPAYHOLDBACK=<?>"
			.LinkProperty.Name = "IDWRPAYHOLDBACK"
			.LinkProperty.Value = "ID"
		End With
		Fields.Add(Field)

		' A link field's name need not match its table: WORKER reads EREMPLOYEE through IDWORKER.
		Field = Fields.newField
		With Field
			.Name = "WORKER"
			.FType = SAFDataType.SAFObject
			.LinkObject = "EREMPLOYEE"
			.LinkAttributes = LinkAttributeEnum.SAFLinkCascadeSet
			.LinkQuery = "ID=<?>"
			.LinkProperty.Name = "ID"
			.LinkProperty.Value = "IDWORKER"
		End With
		Fields.Add(Field)

		Field = Fields.newField
		With Field
			.Name = "GRCOMPANY"
			.FType = SAFDataType.SAFObject
			.LinkObject = "GRCOMPANY"
			.LinkAttributes = LinkAttributeEnum.SAFLinkCascadeSet
			.LinkQuery = "ID=<?>"
			.LinkProperty.Name = "ID"
			.LinkProperty.Value = "IDGRCOMPANY"
		End With
		Fields.Add(Field)

		Field = Fields.newField
		With Field
			.Name = "GRPROJECT"
			.FType = SAFDataType.SAFObject
			.LinkObject = "GRPROJECT"
			.LinkAttributes = LinkAttributeEnum.SAFLinkCascadeSet
			.LinkQuery = "ID=<?>"
			.LinkProperty.Name = "ID"
			.LinkProperty.Value = "IDGRPROJECT"
		End With
		Fields.Add(Field)

		Field = Fields.newField
		With Field
			.Name = "GRDEPARTMENT"
			.FType = SAFDataType.SAFObject
			.LinkObject = "GRDEPARTMENT"
			.LinkAttributes = LinkAttributeEnum.SAFLinkCascadeSet
			.LinkQuery = "ID=<?>"
			.LinkProperty.Name = "ID"
			.LinkProperty.Value = "IDGRDEPARTMENT"
		End With
		Fields.Add(Field)

		Field = Fields.newField
		With Field
			.Name = "DRSTORE"
			.FType = SAFDataType.SAFObject
			.LinkObject = "DRSTORE"
			.LinkAttributes = LinkAttributeEnum.SAFLinkCascadeSet
			.LinkQuery = "ID=<?>"
			.LinkProperty.Name = "ID"
			.LinkProperty.Value = "IDDRSTORE"
		End With
		Fields.Add(Field)

		Field = Fields.newField
		With Field
			.Name = "GRARTICLE"
			.FType = SAFDataType.SAFObject
			.LinkObject = "GRARTICLE"
			.LinkAttributes = LinkAttributeEnum.SAFLinkCascadeSet
			.LinkQuery = "ID=<?>"
			.LinkProperty.Name = "ID"
			.LinkProperty.Value = "IDGRARTICLE"
		End With
		Fields.Add(Field)

		Field = Fields.newField
		With Field
			.Name = "WRINCOME"
			.FType = SAFDataType.SAFObject
			.LinkObject = "WRINCOME"
			.LinkAttributes = LinkAttributeEnum.SAFLinkCascadeSet
			.LinkQuery = "ID=<?>"
			.LinkProperty.Name = "ID"
			.LinkProperty.Value = "IDWRINCOME"
		End With
		Fields.Add(Field)

		' EXPENSEACCOUNT, INTERIMACCOUNT and BRACCOUNT all point at the BRACCOUNT table and differ
		' only in the local key column each one uses.
		Field = Fields.newField
		With Field
			.Name = "EXPENSEACCOUNT"
			.FType = SAFDataType.SAFObject
			.LinkObject = "BRACCOUNT"
			.LinkAttributes = LinkAttributeEnum.SAFLinkCascadeSet
			.LinkQuery = "ID=<?>"
			.LinkProperty.Name = "ID"
			.LinkProperty.Value = "IDEXPENSEACCOUNT"
		End With
		Fields.Add(Field)

		Field = Fields.newField
		With Field
			.Name = "INTERIMACCOUNT"
			.FType = SAFDataType.SAFObject
			.LinkObject = "BRACCOUNT"
			.LinkAttributes = LinkAttributeEnum.SAFLinkCascadeSet
			.LinkQuery = "ID=<?>"
			.LinkProperty.Name = "ID"
			.LinkProperty.Value = "IDINTERIMACCOUNT"
		End With
		Fields.Add(Field)

		Field = Fields.newField
		With Field
			.Name = "BRACCOUNT"
			.FType = SAFDataType.SAFObject
			.LinkObject = "BRACCOUNT"
			.LinkAttributes = LinkAttributeEnum.SAFLinkCascadeSet
			.LinkQuery = "ID=<?>"
			.LinkProperty.Name = "ID"
			.LinkProperty.Value = "IDBRACCOUNT"
		End With
		Fields.Add(Field)

		' WRPAYHOLDBACKREL and NOTCOUNT are the two sides of one relation table. The first lists
		' rows where this holdback is IDWRPAYHOLDBACK, the second rows where it is
		' IDNOTCOUNTHOLDBACK, the same pairing the helper views follow.
		Field = Fields.newField
		With Field
			.Name = "WRPAYHOLDBACKREL"
			.FType = SAFDataType.SAFObject
			.LinkObject = "WRPAYHOLDBACKREL"
			.LinkAttributes = LinkAttributeEnum.SAFLinkObjectSetEachRowExists _
															Or LinkAttributeEnum.SAFLinkNoCascadeDelete _
															Or LinkAttributeEnum.SAFLinkMember
			.LinkQuery = "IDWRPAYHOLDBACK=<?>"
			.LinkProperty.Name = "IDWRPAYHOLDBACK"
			.LinkProperty.Value = "ID"
		End With
		Fields.Add(Field)

		Field = Fields.newField
		With Field
			.Name = "NOTCOUNT"
			.FType = SAFDataType.SAFObject
			.LinkObject = "WRPAYHOLDBACKREL"
			.LinkAttributes = LinkAttributeEnum.SAFLinkObjectSetEachRowExists _
															Or LinkAttributeEnum.SAFLinkNoCascadeDelete _
															Or LinkAttributeEnum.SAFLinkMember
			.LinkQuery = "IDNOTCOUNTHOLDBACK=<?>"
			.LinkProperty.Name = "IDNOTCOUNTHOLDBACK"
			.LinkProperty.Value = "ID"
		End With
		Fields.Add(Field)

		' HOURFORMULA, WRFORMULA and DAYFORMULA all read the WRFORMULA table, each through its own
		' key column.
		Field = Fields.newField
		With Field
			.Name = "HOURFORMULA"
			.FType = SAFDataType.SAFObject
			.LinkObject = "WRFORMULA"
			.LinkAttributes = LinkAttributeEnum.SAFLinkCascadeSet
			.LinkQuery = "ID=<?>"
			.LinkProperty.Name = "ID"
			.LinkProperty.Value = "IDHOURFORMULA"
		End With
		Fields.Add(Field)

		Field = Fields.newField
		With Field
			.Name = "WRFORMULA"
			.FType = SAFDataType.SAFObject
			.LinkObject = "WRFORMULA"
			.LinkAttributes = LinkAttributeEnum.SAFLinkCascadeSet
			.LinkQuery = "ID=<?>"
			.LinkProperty.Name = "ID"
			.LinkProperty.Value = "IDWRFORMULA"
		End With
		Fields.Add(Field)

		Field = Fields.newField
		With Field
			.Name = "DAYFORMULA"
			.FType = SAFDataType.SAFObject
			.LinkObject = "WRFORMULA"
			.LinkAttributes = LinkAttributeEnum.SAFLinkCascadeSet
			.LinkQuery = "ID=<?>"
			.LinkProperty.Name = "ID"
			.LinkProperty.Value = "IDDAYFORMULA"
		End With
		Fields.Add(Field)

		' Base query of the inner object; the Query property below reads and replaces this same
		' value.
		mData.Query = "SELECT * FROM WRPAYHOLDBACK"
	End Sub

	''' <summary>
	''' Type name used in the audit lookup, the Code query and the log entries of AggregateRecords.
	''' </summary>
	Private ReadOnly Property ISAFObject_SAFType() As String Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.SAFType
		Get
			ISAFObject_SAFType = "WRPayHoldback"
		End Get
	End Property

	''' <summary>
	''' Forwards to the inner object, so SAFConnect must already be set for that object to exist.
	''' </summary>
	Private Function ISAFObject_Init() As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Init
		ISAFObject_Init = mData.Init()
	End Function

	''' <summary>
	''' New records start with whatever the inner object provides; the codes, TS and flags are
	''' filled only at Update.
	''' </summary>
	Private Function ISAFObject_AddNew() As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.AddNew
		ISAFObject_AddNew = mData.AddNew()
	End Function

	''' <summary>
	''' Prepares the current record before the inner object saves it. The steps run in a fixed
	''' order, so the generated codes are already in place when CheckUniqueFields receives the
	''' record.
	''' </summary>
	Private Function ISAFObject_Update() As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Update
		Dim UpdateError As String

		' An empty or DBNull DXCode gets a generated value from GetDXCode. A filled DXCode is
		' overwritten with Code only when the UpdateRegisterXML user option is on, which keeps the
		' two in step.
		If IsDBNull(mData.Field("DXCode")) OrElse CStr(mData.Field("DXCode")) = "" Then
			mData.Field("DXCode") = GetDXCode(mData, "")
		Else
			If CBool(mSAFConnect.GetUserOption(0, "GDocument", "UpdateRegisterXML", 0, False)) Then
				mData.Field("DXCode") = mData.Field("Code")
			End If
		End If

		mData.Field("TS") = Now

		' Clears the 256 bit and keeps all the others, through x And (x Xor 256). Example: 260
		' (256+4) gives 260 And 4 = 4, and 4 gives 4 And 260 = 4, so an unset bit stays unset.
		mData.let_Field("SYS_FLAGS", CInt(mData.Field("SYS_FLAGS")) And (CInt(mData.Field("SYS_FLAGS")) Xor 256))

		' Unlike DXCode, ExportCode is filled only when it is empty and is never copied from Code.
		If CStr(mData.Field("ExportCode")) = "" Then
			mData.Field("ExportCode") = GetDXCode(mData, "")
		End If

		' A non-empty result is treated as an error message. The edit is cancelled and the inner
		' object is marked invalid with that message. The same text goes to mErrorDescription so
		' the ErrorDescription attribute of this wrapper reports it, and nothing is saved.
		UpdateError = CheckUniqueFields(mData)
		If UpdateError <> "" Then
			ISAFObject_CancelUpdate()
			mData.Attributes(ISAFObjectAttributeEnum.SAFObjectAttributeIsValid) = False 'Nem hiteles a record.
			mData.Attributes(ISAFObjectAttributeEnum.SAFObjectAttributeErrorDescription) = UpdateError
			mErrorDescription = UpdateError
			Return False
		End If

		' Reached only when the uniqueness check passed; the inner object's result is returned as
		' is.
		ISAFObject_Update = mData.Update
	End Function

	''' <summary>
	''' Also called by Update when the uniqueness check fails, which discards the pending changes.
	''' </summary>
	Private Function ISAFObject_CancelUpdate() As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.CancelUpdate
		ISAFObject_CancelUpdate = mData.CancelUpdate
	End Function

	Private Function ISAFObject_Delete() As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Delete
		ISAFObject_Delete = mData.Delete()
	End Function

	''' <summary>
	''' Move and the navigation members below forward straight to the inner object, so the cursor
	''' position, BOF and EOF all belong to it.
	''' </summary>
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
		ISAFObject_NextRec = mData.NextRec()
	End Function

	Private ReadOnly Property ISAFObject_Count() As Integer Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Count
		Get
			Return mData.Count
		End Get
	End Property

	''' <summary>
	''' All three options pass through unchanged.
	''' </summary>
	Private Function ISAFObject_Requery(Optional ByVal memberQuery As Boolean = True, Optional ByVal deep As Boolean = False, Optional ByVal localQuery As Boolean = False) As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Requery
		Return mData.Requery(memberQuery, deep, localQuery)
	End Function

	Private Function ISAFObject_Find(ByVal vFind As String, Optional ByVal direction As SAFFindDirectionEnum = SAFFindDirectionEnum.SAFNext) As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Find
		ISAFObject_Find = mData.Find(vFind, direction)
	End Function

	Private Function ISAFObject_ChangeStructure(ByVal NewFields As ISAFFields) As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.ChangeStructure
		ISAFObject_ChangeStructure = mData.ChangeStructure(NewFields)
	End Function

	Private ReadOnly Property ISAFObject_LinkProperty() As ISAFProperty Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.LinkProperty
		Get
			ISAFObject_LinkProperty = mData.LinkProperty
		End Get
	End Property

	Private Function ISAFObject_GetRows(Optional ByVal rows As Integer = -1, Optional ByVal start As Object = Nothing, Optional ByVal fields As Object = Nothing, Optional ByVal includeBookmarks As Boolean = True) As Object Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.GetRows
		Return mData.GetRows(rows, start, fields, includeBookmarks)
	End Function

	Private ReadOnly Property ISAFObject_Fields() As ISAFFields Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Fields
		Get
			ISAFObject_Fields = mData.Fields
		End Get
	End Property

	''' <summary>
	''' Goes through the Field setter, so dotted names and object values get the same handling as
	''' direct assignments.
	''' </summary>
	Private Sub ISAFObject_let_Field(ByVal pIndex As String, ByVal pValue As Object) Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.let_Field
		Item(pIndex) = pValue
	End Sub

	''' <summary>
	''' Reads always come from the inner object, with dotted names passed through as given. Writes
	''' split three ways. Object references use the inner Field setter, with strings excluded
	''' because .NET strings are references too. Names with a dot set a field on a linked
	''' sub-object, and everything else goes through let_Field.
	''' </summary>
	Private Property Item(ByVal pIndex As String) As Object Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Field
		Get
			Return mData.Field(pIndex)
		End Get
		Set(ByVal value As Object)
			If IsReference(value) AndAlso Not TypeOf value Is String Then
				mData.Field(pIndex) = value
			ElseIf InStr(1, pIndex, ".") > 0 Then
				mData.let_Attributes(ISAFObjectAttributeEnum.SAFObjectAttributeSUBCALL, True)
				Dim DotPos As Integer
				DotPos = InStr(1, pIndex, ".")
				Dim SRec As Mellaria.SAF.SAFTypeLibNET.ISAFObject
				SRec = mData.Field(Left(pIndex, DotPos - 1))
				SRec.Field(Mid(pIndex, DotPos + 1)) = value
			Else
				mData.let_Field(pIndex, value)
			End If
		End Set
	End Property

	''' <summary>
	''' Order, Filter, Query, BOF, EOF and Bookmark are plain pass-throughs to the inner object.
	''' </summary>
	Private Property ISAFObject_Order() As String Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Order
		Get
			ISAFObject_Order = mData.Order()
		End Get
		Set(ByVal value As String)
			mData.Order() = value
		End Set
	End Property

	Private Property ISAFObject_Filter() As String Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Filter
		Get
			ISAFObject_Filter = mData.Filter
		End Get
		Set(ByVal value As String)
			mData.Filter = value
		End Set
	End Property

	Private Property ISAFObject_Query() As String Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Query
		Get
			ISAFObject_Query = mData.Query()
		End Get
		Set(ByVal value As String)
			mData.Query = value
		End Set
	End Property

	Private ReadOnly Property ISAFObject_BOF() As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.BOF
		Get
			Return mData.BOF
		End Get
	End Property

	Private ReadOnly Property ISAFObject_EOF() As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.EOF
		Get
			Return mData.EOF
		End Get
	End Property

	Private Property ISAFObject_Bookmark() As Object Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Bookmark
		Get
			Return mData.Bookmark
		End Get
		Set(ByVal value As Object)
			mData.Bookmark = value
		End Set
	End Property

	''' <summary>
	''' Goes through the Attributes setter below.
	''' </summary>
	Private Sub ISAFObject_let_Attributes(ByVal pIndex As SAFTypeLibNET.ISAFObjectAttributeEnum, ByVal pValue As Object) Implements SAFTypeLibNET.ISAFObject.let_Attributes
		Item(pIndex) = pValue
	End Sub

	''' <summary>
	''' Answers a few attributes itself and forwards the rest to the inner object. The setter always
	''' forwards, so writing one of the attributes answered here changes only the inner object, and
	''' a later read still returns this class's value.
	''' </summary>
	Private Property Item(ByVal index As Mellaria.SAF.SAFTypeLibNET.ISAFObjectAttributeEnum) As Object Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Attributes
		Get

			Select Case index

				' ID is clustered and primary, CODE and DXCODE carry unique indexes, and NAME plus
				' five ID columns get plain ones, matching the IndexType set on each field in
				' InitFields. A new params set is built on each read.
				Case SAFTypeLibNET.ISAFObjectAttributeEnum.SAFObjectAttributeKeyDefinition
					Dim KeyDefinitions As SAFParamsTypeLib.ISAFParams = mSAFConnect.Parent.newISAFParams
					With KeyDefinitions
						ParamsValue(KeyDefinitions, "Clustered") = "ID"
						ParamsValue(KeyDefinitions, "Primary") = "ID"
						ParamsValue(KeyDefinitions, "U_WRPayHoldback_CODE", "Unique") = True
						ParamsValue(KeyDefinitions, "U_WRPayHoldback_CODE", "Field_1") = "CODE"
						ParamsValue(KeyDefinitions, "U_WRPayHoldback_DXCODE", "Unique") = True
						ParamsValue(KeyDefinitions, "U_WRPayHoldback_DXCODE", "Field_1") = "DXCODE"
						ParamsValue(KeyDefinitions, "I_WRPayHoldback_NAME", "Field_1") = "NAME"
						ParamsValue(KeyDefinitions, "I_WRPayHoldback_IDGRCOMPANY", "Field_1") = "IDGRCOMPANY"
						ParamsValue(KeyDefinitions, "I_WRPayHoldback_IDGRARTICLE", "Field_1") = "IDGRARTICLE"
						ParamsValue(KeyDefinitions, "I_WRPayHoldback_IDEXPENSEACCOUNT", "Field_1") = "IDEXPENSEACCOUNT"
						ParamsValue(KeyDefinitions, "I_WRPayHoldback_IDINTERIMACCOUNT", "Field_1") = "IDINTERIMACCOUNT"
						ParamsValue(KeyDefinitions, "I_WRPayHoldback_IDBRACCOUNT", "Field_1") = "IDBRACCOUNT"
					End With
					Return KeyDefinitions

				' Lists the tables that refer to this one; each row gives a table name, its
				' referencing column and a flag. A table appears once per referencing column, as
				' WRPayHoldbackRel, WPPersonRows and WRPerson do. The array is sized 19 by 3, so
				' adding a row means raising the first bound.
				Case SAFTypeLibNET.ISAFObjectAttributeEnum.SAFObjectAttributeMembers
					Dim Members(18, 2) As Object

					Members(0, 0) = "WRPayAccountRel"
					Members(0, 1) = "IDWRPAYHOLDBACK"
					Members(0, 2) = False
					Members(1, 0) = "WRPayHoldbackCatRel"
					Members(1, 1) = "IDWRPAYHOLDBACK"
					Members(1, 2) = False
					Members(2, 0) = "WRPayHoldbackMin"
					Members(2, 1) = "IDWRPAYHOLDBACK"
					Members(2, 2) = False
					Members(3, 0) = "WRPayHoldbackRow"
					Members(3, 1) = "IDWRPAYHOLDBACK"
					Members(3, 2) = False
					Members(4, 0) = "WRPayHoldbackRel"
					Members(4, 1) = "IDWRPAYHOLDBACK"
					Members(4, 2) = False
					Members(5, 0) = "WRPayHoldbackRel"
					Members(5, 1) = "IDNOTCOUNTHOLDBACK"
					Members(5, 2) = False
					Members(6, 0) = "WRPersonVBalance"
					Members(6, 1) = "IDWRPAYHOLDBACK"
					Members(6, 2) = True
					Members(7, 0) = "WDocumentRow"
					Members(7, 1) = "IDWRPAYHOLDBACK"
					Members(7, 2) = True
					Members(8, 0) = "WRPersonHoldback"
					Members(8, 1) = "IDWRPAYHOLDBACK"
					Members(8, 2) = True
					Members(9, 0) = "WQReportRow"
					Members(9, 1) = "IDWRPAYHOLDBACK"
					Members(9, 2) = False
					Members(10, 0) = "WPStatementRow"
					Members(10, 1) = "IDWRPAYHOLDBACK"
					Members(10, 2) = False

					Members(11, 0) = "WPPersonRows"
					Members(11, 1) = "IDAPAYHOLDBACK"
					Members(11, 2) = False
					Members(12, 0) = "WPPersonRows"
					Members(12, 1) = "IDWRPAYHOLDBACK"
					Members(12, 2) = False
					Members(13, 0) = "WPPayrollTaxRow"
					Members(13, 1) = "IDWRPAYHOLDBACK"
					Members(13, 2) = False
					Members(14, 0) = "WPReportRow"
					Members(14, 1) = "IDWRPAYHOLDBACK"
					Members(14, 2) = False
					Members(15, 0) = "WPPayrollTax"
					Members(15, 1) = "IDWRPAYHOLDBACK"
					Members(15, 2) = False
					Members(16, 0) = "WRPerson"
					Members(16, 1) = "IDWRPAYHOLDBACK"
					Members(16, 2) = True
					Members(17, 0) = "WRPerson"
					Members(17, 1) = "IDWRPAYHOLDBACK2"
					Members(17, 2) = True
					Members(18, 0) = "WRPerson"
					Members(18, 1) = "IDWRPAYHOLDBACK3"
					Members(18, 2) = True
					Return Members

				' Returns this object's own message, which IsValid and Update set.
				Case SAFTypeLibNET.ISAFObjectAttributeEnum.SAFObjectAttributeErrorDescription
					Return mErrorDescription

				' These values are fixed here and never taken from the inner object.
				Case SAFTypeLibNET.ISAFObjectAttributeEnum.SAFObjectAttributeSoftDelete
					Return False
				Case SAFTypeLibNET.ISAFObjectAttributeEnum.SAFObjectAttributeMember
					Return False

				' Fixed value, answered here rather than by the inner object.
				Case SAFTypeLibNET.ISAFObjectAttributeEnum.SAFObjectAttributeTableCode
					Return 3173

				Case Else
					Return mData.Attributes(index)
			End Select
		End Get
		Set(ByVal Value As Object)

			' Same split as the Field setter: object references other than strings go through the
			' property setter, and other values through let_Attributes.
			If IsReference(Value) AndAlso Not TypeOf Value Is String Then
				mData.Attributes(index) = Value
			Else
				mData.let_Attributes(index, Value)
			End If

		End Set
	End Property

	''' <summary>
	''' Tag is stored on the inner object, not on this wrapper.
	''' </summary>
	Private Property ISAFObject_Tag() As Object Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Tag
		Get
			ISAFObject_Tag = mData.Tag()
		End Get
		Set(ByVal value As Object)
			mData.Tag() = value
		End Set
	End Property

	''' <summary>
	''' The first assignment creates the inner object, makes this wrapper its Parent, hands it the
	''' connection and builds its fields. Later assignments only replace mSAFConnect here and leave
	''' the inner object on the connection it got first.
	''' </summary>
	Private Property ISAFObject_SAFConnect() As SAFTypeLibNET.ISAFConnect Implements SAFTypeLibNET.ISAFObject.SAFConnect
		Get
			Return mSAFConnect
		End Get
		Set(ByVal value As SAFTypeLibNET.ISAFConnect)
			mSAFConnect = value
			' Parent is set before InitFields runs. This block must finish before any other member
			' is used, since every other member relies on the inner object.
			If mData Is Nothing Then
				mData = mSAFConnect.GetISAFObjectImpl
				mData.Parent = Me
				mData.SAFConnect = mSAFConnect
				InitFields()
			End If
		End Set
	End Property

	''' <summary>
	''' Holds the containing object as given; nothing in this class reads it besides this getter.
	''' </summary>
	Private Property ISAFObject_Parent() As SAFTypeLibNET.ISAFObject Implements SAFTypeLibNET.ISAFObject.Parent
		Get
			Return mParent
		End Get
		Set(ByVal value As SAFTypeLibNET.ISAFObject)
			mParent = value
		End Set
	End Property
End Class
