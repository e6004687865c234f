' Wraps an inner ISAFObject (mData) and exposes it to COM as a record set whose schema and source
' query it defines itself. Setting SAFConnect is the first step. It stores the connection, fetches
' the inner implementation from it, makes this object the inner object's parent and runs
' InitFields to declare the fields and the SELECT query. Almost every interface member then
' forwards straight to mData, so any call made before SAFConnect is set finds mData as Nothing and
' fails. The class adds logic of its own in only a few places: dotted field paths, error capture
' in IsValid, and a handful of attribute answers such as the index description and fixed
' IsNew/IsModified flags.
Imports System.Runtime.InteropServices
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.ServFunctions

''' <summary>
''' Class WPTaxRetExtras2_09
''' </summary>
<ClassInterface(ClassInterfaceType.None)> _
<ComVisible(True)> _
<ProgId("WPTaxRetExtras2_09_NET.WPTaxRetExtras2_09")> _
<ComDefaultInterface(GetType(SAFTypeLibNET.ISAFObject))> _
Public Class WPTaxRetExtras2_09
	Implements SAFTypeLibNET.ISAFObject

	''' <summary>
	''' Connection supplied through the SAFConnect property. It is used to create mData and to build
	''' new ISAFParams objects in Execute and Attributes, so it must be set before those members
	''' run.
	''' </summary>
	Private mSAFConnect As SAFTypeLibNET.ISAFConnect
	''' <summary>
	''' Inner object that does the real data work. It is created once, on the first SAFConnect
	''' assignment, and nearly every interface member forwards to it unchanged.
	''' </summary>
	Private mData As SAFTypeLibNET.ISAFObject
	''' <summary>
	''' Parent as set by the caller through the Parent property. It is stored separately from
	''' mData.Parent, which always points back at this wrapper.
	''' </summary>
	Private mParent As SAFTypeLibNET.ISAFObject
	''' <summary>
	''' Last validation error copied from mData by IsValid. It starts empty and is returned for the
	''' ErrorDescription attribute. Nothing here clears it, so a later successful validation leaves
	''' the old text in place.
	''' </summary>
	Private mErrorDescription As String = ""

	''' <summary>
	''' The constructor does no set-up. The object becomes usable only after its SAFConnect property
	''' has been assigned.
	''' </summary>
	Sub New()
	End Sub

	''' <summary>
	''' Forwards a named command to mData. When the caller passes no params, a fresh ISAFParams is
	''' created from the connection's parent. Because params is ByRef, the caller receives that new
	''' object back. The return value is whatever mData.Execute returns for the name.
	''' </summary>
	Private Function Execute(ByVal name As String, Optional ByRef params As Mellaria.SAF.SAFParamsTypeLib.ISAFParams = Nothing, Optional ByVal pID As Integer = 0) As Object Implements SAFTypeLibNET.ISAFObject.Execute
		' A params object supplied by the caller is passed on untouched, and pID is then ignored,
		' even when it is nonzero.
		If (params Is Nothing) Then
			params = Me.mSAFConnect.Parent.newISAFParams()
			' The ID value is written only into a newly created params, and only when pID is
			' nonzero. With pID = 0, the new params carries no ID entry.
			If (pID <> 0) Then
				SAFServFunctions.ParamsValue(params, "ID", "1") = pID
			End If
		End If
		Dim func As String = name
		' The third argument passed to mData is the constant 0, so pID reaches the inner object
		' only through the "ID" entry written above.
		Return Me.mData.Execute(name, params, 0)
	End Function

	''' <summary>
	''' Declares the record layout on mData's field collection and then sets the source query. It is
	''' called from the SAFConnect setter right after mData is created. Each field follows the same
	''' pattern: newField, then name, type and attributes, then Add.
	''' </summary>
	Private Sub InitFields()
		Dim pField As SAFTypeLibNET.ISAFField
		With Me.mData.Fields
			' Clearing first makes the field list exactly the set declared below, even if the
			' collection already held fields.
			.Clear()

			' ID is the only integer key. It is required and carries the clustered index, which
			' matches the "Clustered" and "Primary" entries reported by the AssociatedParams
			' attribute.
			pField = .newField()
			With pField
				.Name = "ID"
				.FType = SAFTypeLibNET.SAFDataType.dtInteger
				.set_Attributes(ISAFFieldAttributeEnum.seFieldIsKey, True)
				.set_Attributes(ISAFFieldAttributeEnum.seFieldRequired, True)
				.IndexType = IndexTypeEnum.seIndexClustered
			End With
			.Add(pField)

			' SYS_FLAGS is a required bit-flags field. Unlike the long-text fields that follow, it
			' is not marked no-audit.
			pField = .newField()
			With pField
				.Name = "SYS_FLAGS"
				.FType = SAFTypeLibNET.SAFDataType.dtBitFlags
				.set_Attributes(ISAFFieldAttributeEnum.seFieldRequired, True)
			End With
			.Add(pField)

			' From here to XVTMAKS every field has the same shape: long text, marked no-audit,
			' with no required flag and no index. A new field of this kind can be added by copying
			' one of these blocks.
			pField = .newField()
			With pField
				.Name = "INF11T2V1"
				.FType = SAFTypeLibNET.SAFDataType.dtLongText
				.set_Attributes(ISAFFieldAttributeEnum.seFieldNoAudit, True)
			End With
			.Add(pField)

			pField = .newField()
			With pField
				.Name = "INF11T2V3"
				.FType = SAFTypeLibNET.SAFDataType.dtLongText
				.set_Attributes(ISAFFieldAttributeEnum.seFieldNoAudit, True)
			End With
			.Add(pField)

			pField = .newField()
			With pField
				.Name = "INF11V10"
				.FType = SAFTypeLibNET.SAFDataType.dtLongText
				.set_Attributes(ISAFFieldAttributeEnum.seFieldNoAudit, True)
			End With
			.Add(pField)

			pField = .newField()
			With pField
				.Name = "INF11V9"
				.FType = SAFTypeLibNET.SAFDataType.dtLongText
				.set_Attributes(ISAFFieldAttributeEnum.seFieldNoAudit, True)
			End With
			.Add(pField)

			pField = .newField()
			With pField
				.Name = "INF1TAR1"
				.FType = SAFTypeLibNET.SAFDataType.dtLongText
				.set_Attributes(ISAFFieldAttributeEnum.seFieldNoAudit, True)
			End With
			.Add(pField)

			pField = .newField()
			With pField
				.Name = "INF1TAR2"
				.FType = SAFTypeLibNET.SAFDataType.dtLongText
				.set_Attributes(ISAFFieldAttributeEnum.seFieldNoAudit, True)
			End With
			.Add(pField)

			pField = .newField()
			With pField
				.Name = "INF1TAR3"
				.FType = SAFTypeLibNET.SAFDataType.dtLongText
				.set_Attributes(ISAFFieldAttributeEnum.seFieldNoAudit, True)
			End With
			.Add(pField)

			pField = .newField()
			With pField
				.Name = "INF1V8"
				.FType = SAFTypeLibNET.SAFDataType.dtLongText
				.set_Attributes(ISAFFieldAttributeEnum.seFieldNoAudit, True)
			End With
			.Add(pField)

			pField = .newField()
			With pField
				.Name = "INF1V9"
				.FType = SAFTypeLibNET.SAFDataType.dtLongText
				.set_Attributes(ISAFFieldAttributeEnum.seFieldNoAudit, True)
			End With
			.Add(pField)

			pField = .newField()
			With pField
				.Name = "L4R15"
				.FType = SAFTypeLibNET.SAFDataType.dtLongText
				.set_Attributes(ISAFFieldAttributeEnum.seFieldNoAudit, True)
			End With
			.Add(pField)

			pField = .newField()
			With pField
				.Name = "L4R18"
				.FType = SAFTypeLibNET.SAFDataType.dtLongText
				.set_Attributes(ISAFFieldAttributeEnum.seFieldNoAudit, True)
			End With
			.Add(pField)

			pField = .newField()
			With pField
				.Name = "L4R19"
				.FType = SAFTypeLibNET.SAFDataType.dtLongText
				.set_Attributes(ISAFFieldAttributeEnum.seFieldNoAudit, True)
			End With
			.Add(pField)

			pField = .newField()
			With pField
				.Name = "L4R20"
				.FType = SAFTypeLibNET.SAFDataType.dtLongText
				.set_Attributes(ISAFFieldAttributeEnum.seFieldNoAudit, True)
			End With
			.Add(pField)

			pField = .newField()
			With pField
				.Name = "L4R21_1"
				.FType = SAFTypeLibNET.SAFDataType.dtLongText
				.set_Attributes(ISAFFieldAttributeEnum.seFieldNoAudit, True)
			End With
			.Add(pField)

			pField = .newField()
			With pField
				.Name = "L4R21_2"
				.FType = SAFTypeLibNET.SAFDataType.dtLongText
				.set_Attributes(ISAFFieldAttributeEnum.seFieldNoAudit, True)
			End With
			.Add(pField)

			pField = .newField()
			With pField
				.Name = "L4R23"
				.FType = SAFTypeLibNET.SAFDataType.dtLongText
				.set_Attributes(ISAFFieldAttributeEnum.seFieldNoAudit, True)
			End With
			.Add(pField)

			pField = .newField()
			With pField
				.Name = "L4R24"
				.FType = SAFTypeLibNET.SAFDataType.dtLongText
				.set_Attributes(ISAFFieldAttributeEnum.seFieldNoAudit, True)
			End With
			.Add(pField)

			pField = .newField()
			With pField
				.Name = "L4R6"
				.FType = SAFTypeLibNET.SAFDataType.dtLongText
				.set_Attributes(ISAFFieldAttributeEnum.seFieldNoAudit, True)
			End With
			.Add(pField)

			pField = .newField()
			With pField
				.Name = "L4R7"
				.FType = SAFTypeLibNET.SAFDataType.dtLongText
				.set_Attributes(ISAFFieldAttributeEnum.seFieldNoAudit, True)
			End With
			.Add(pField)

			pField = .newField()
			With pField
				.Name = "L4R8"
				.FType = SAFTypeLibNET.SAFDataType.dtLongText
				.set_Attributes(ISAFFieldAttributeEnum.seFieldNoAudit, True)
			End With
			.Add(pField)

			pField = .newField()
			With pField
				.Name = "L5R10"
				.FType = SAFTypeLibNET.SAFDataType.dtLongText
				.set_Attributes(ISAFFieldAttributeEnum.seFieldNoAudit, True)
			End With
			.Add(pField)

			pField = .newField()
			With pField
				.Name = "L5R11"
				.FType = SAFTypeLibNET.SAFDataType.dtLongText
				.set_Attributes(ISAFFieldAttributeEnum.seFieldNoAudit, True)
			End With
			.Add(pField)

			pField = .newField()
			With pField
				.Name = "L5R12"
				.FType = SAFTypeLibNET.SAFDataType.dtLongText
				.set_Attributes(ISAFFieldAttributeEnum.seFieldNoAudit, True)
			End With
			.Add(pField)

			pField = .newField()
			With pField
				.Name = "L5R13"
				.FType = SAFTypeLibNET.SAFDataType.dtLongText
				.set_Attributes(ISAFFieldAttributeEnum.seFieldNoAudit, True)
			End With
			.Add(pField)

			pField = .newField()
			With pField
				.Name = "L5R14"
				.FType = SAFTypeLibNET.SAFDataType.dtLongText
				.set_Attributes(ISAFFieldAttributeEnum.seFieldNoAudit, True)
			End With
			.Add(pField)

			pField = .newField()
			With pField
				.Name = "L5R15"
				.FType = SAFTypeLibNET.SAFDataType.dtLongText
				.set_Attributes(ISAFFieldAttributeEnum.seFieldNoAudit, True)
			End With
			.Add(pField)

			pField = .newField()
			With pField
				.Name = "L5R16"
				.FType = SAFTypeLibNET.SAFDataType.dtLongText
				.set_Attributes(ISAFFieldAttributeEnum.seFieldNoAudit, True)
			End With
			.Add(pField)

			pField = .newField()
			With pField
				.Name = "L5R17"
				.FType = SAFTypeLibNET.SAFDataType.dtLongText
				.set_Attributes(ISAFFieldAttributeEnum.seFieldNoAudit, True)
			End With
			.Add(pField)

			pField = .newField()
			With pField
				.Name = "L5R18"
				.FType = SAFTypeLibNET.SAFDataType.dtLongText
				.set_Attributes(ISAFFieldAttributeEnum.seFieldNoAudit, True)
			End With
			.Add(pField)

			pField = .newField()
			With pField
				.Name = "L5R19"
				.FType = SAFTypeLibNET.SAFDataType.dtLongText
				.set_Attributes(ISAFFieldAttributeEnum.seFieldNoAudit, True)
			End With
			.Add(pField)

			pField = .newField()
			With pField
				.Name = "L5R2"
				.FType = SAFTypeLibNET.SAFDataType.dtLongText
				.set_Attributes(ISAFFieldAttributeEnum.seFieldNoAudit, True)
			End With
			.Add(pField)

			pField = .newField()
			With pField
				.Name = "L5R20"
				.FType = SAFTypeLibNET.SAFDataType.dtLongText
				.set_Attributes(ISAFFieldAttributeEnum.seFieldNoAudit, True)
			End With
			.Add(pField)

			pField = .newField()
			With pField
				.Name = "L5R21"
				.FType = SAFTypeLibNET.SAFDataType.dtLongText
				.set_Attributes(ISAFFieldAttributeEnum.seFieldNoAudit, True)
			End With
			.Add(pField)

			pField = .newField()
			With pField
				.Name = "L5R22"
				.FType = SAFTypeLibNET.SAFDataType.dtLongText
				.set_Attributes(ISAFFieldAttributeEnum.seFieldNoAudit, True)
			End With
			.Add(pField)

			pField = .newField()
			With pField
				.Name = "L5R24"
				.FType = SAFTypeLibNET.SAFDataType.dtLongText
				.set_Attributes(ISAFFieldAttributeEnum.seFieldNoAudit, True)
			End With
			.Add(pField)

			pField = .newField()
			With pField
				.Name = "L5R3"
				.FType = SAFTypeLibNET.SAFDataType.dtLongText
				.set_Attributes(ISAFFieldAttributeEnum.seFieldNoAudit, True)
			End With
			.Add(pField)

			pField = .newField()
			With pField
				.Name = "L5R4"
				.FType = SAFTypeLibNET.SAFDataType.dtLongText
				.set_Attributes(ISAFFieldAttributeEnum.seFieldNoAudit, True)
			End With
			.Add(pField)

			pField = .newField()
			With pField
				.Name = "L5R5"
				.FType = SAFTypeLibNET.SAFDataType.dtLongText
				.set_Attributes(ISAFFieldAttributeEnum.seFieldNoAudit, True)
			End With
			.Add(pField)

			pField = .newField()
			With pField
				.Name = "L5R7"
				.FType = SAFTypeLibNET.SAFDataType.dtLongText
				.set_Attributes(ISAFFieldAttributeEnum.seFieldNoAudit, True)
			End With
			.Add(pField)

			pField = .newField()
			With pField
				.Name = "L5R8"
				.FType = SAFTypeLibNET.SAFDataType.dtLongText
				.set_Attributes(ISAFFieldAttributeEnum.seFieldNoAudit, True)
			End With
			.Add(pField)

			pField = .newField()
			With pField
				.Name = "L5R9"
				.FType = SAFTypeLibNET.SAFDataType.dtLongText
				.set_Attributes(ISAFFieldAttributeEnum.seFieldNoAudit, True)
			End With
			.Add(pField)

			pField = .newField()
			With pField
				.Name = "L6R1"
				.FType = SAFTypeLibNET.SAFDataType.dtLongText
				.set_Attributes(ISAFFieldAttributeEnum.seFieldNoAudit, True)
			End With
			.Add(pField)

			pField = .newField()
			With pField
				.Name = "L6R1_4"
				.FType = SAFTypeLibNET.SAFDataType.dtLongText
				.set_Attributes(ISAFFieldAttributeEnum.seFieldNoAudit, True)
			End With
			.Add(pField)

			pField = .newField()
			With pField
				.Name = "L6R1_5"
				.FType = SAFTypeLibNET.SAFDataType.dtLongText
				.set_Attributes(ISAFFieldAttributeEnum.seFieldNoAudit, True)
			End With
			.Add(pField)

			pField = .newField()
			With pField
				.Name = "L6R1_7"
				.FType = SAFTypeLibNET.SAFDataType.dtLongText
				.set_Attributes(ISAFFieldAttributeEnum.seFieldNoAudit, True)
			End With
			.Add(pField)

			pField = .newField()
			With pField
				.Name = "L6R1_7_1"
				.FType = SAFTypeLibNET.SAFDataType.dtLongText
				.set_Attributes(ISAFFieldAttributeEnum.seFieldNoAudit, True)
			End With
			.Add(pField)

			pField = .newField()
			With pField
				.Name = "L6R1_7_2"
				.FType = SAFTypeLibNET.SAFDataType.dtLongText
				.set_Attributes(ISAFFieldAttributeEnum.seFieldNoAudit, True)
			End With
			.Add(pField)

			pField = .newField()
			With pField
				.Name = "L6R1_8"
				.FType = SAFTypeLibNET.SAFDataType.dtLongText
				.set_Attributes(ISAFFieldAttributeEnum.seFieldNoAudit, True)
			End With
			.Add(pField)

			pField = .newField()
			With pField
				.Name = "L6R2"
				.FType = SAFTypeLibNET.SAFDataType.dtLongText
				.set_Attributes(ISAFFieldAttributeEnum.seFieldNoAudit, True)
			End With
			.Add(pField)

			pField = .newField()
			With pField
				.Name = "L6R2_3"
				.FType = SAFTypeLibNET.SAFDataType.dtLongText
				.set_Attributes(ISAFFieldAttributeEnum.seFieldNoAudit, True)
			End With
			.Add(pField)

			pField = .newField()
			With pField
				.Name = "L6R2_4"
				.FType = SAFTypeLibNET.SAFDataType.dtLongText
				.set_Attributes(ISAFFieldAttributeEnum.seFieldNoAudit, True)
			End With
			.Add(pField)

			pField = .newField()
			With pField
				.Name = "L6R2_6"
				.FType = SAFTypeLibNET.SAFDataType.dtLongText
				.set_Attributes(ISAFFieldAttributeEnum.seFieldNoAudit, True)
			End With
			.Add(pField)

			pField = .newField()
			With pField
				.Name = "L6R2_6_1"
				.FType = SAFTypeLibNET.SAFDataType.dtLongText
				.set_Attributes(ISAFFieldAttributeEnum.seFieldNoAudit, True)
			End With
			.Add(pField)

			pField = .newField()
			With pField
				.Name = "L6R2_6_2"
				.FType = SAFTypeLibNET.SAFDataType.dtLongText
				.set_Attributes(ISAFFieldAttributeEnum.seFieldNoAudit, True)
			End With
			.Add(pField)

			pField = .newField()
			With pField
				.Name = "L6R2_7"
				.FType = SAFTypeLibNET.SAFDataType.dtLongText
				.set_Attributes(ISAFFieldAttributeEnum.seFieldNoAudit, True)
			End With
			.Add(pField)

			pField = .newField()
			With pField
				.Name = "L6R26"
				.FType = SAFTypeLibNET.SAFDataType.dtLongText
				.set_Attributes(ISAFFieldAttributeEnum.seFieldNoAudit, True)
			End With
			.Add(pField)

			pField = .newField()
			With pField
				.Name = "L6R27"
				.FType = SAFTypeLibNET.SAFDataType.dtLongText
				.set_Attributes(ISAFFieldAttributeEnum.seFieldNoAudit, True)
			End With
			.Add(pField)

			pField = .newField()
			With pField
				.Name = "L6R28"
				.FType = SAFTypeLibNET.SAFDataType.dtLongText
				.set_Attributes(ISAFFieldAttributeEnum.seFieldNoAudit, True)
			End With
			.Add(pField)

			pField = .newField()
			With pField
				.Name = "L6R3"
				.FType = SAFTypeLibNET.SAFDataType.dtLongText
				.set_Attributes(ISAFFieldAttributeEnum.seFieldNoAudit, True)
			End With
			.Add(pField)

			pField = .newField()
			With pField
				.Name = "L6R3_3"
				.FType = SAFTypeLibNET.SAFDataType.dtLongText
				.set_Attributes(ISAFFieldAttributeEnum.seFieldNoAudit, True)
			End With
			.Add(pField)

			pField = .newField()
			With pField
				.Name = "L6R3_4"
				.FType = SAFTypeLibNET.SAFDataType.dtLongText
				.set_Attributes(ISAFFieldAttributeEnum.seFieldNoAudit, True)
			End With
			.Add(pField)

			pField = .newField()
			With pField
				.Name = "L6R3_6"
				.FType = SAFTypeLibNET.SAFDataType.dtLongText
				.set_Attributes(ISAFFieldAttributeEnum.seFieldNoAudit, True)
			End With
			.Add(pField)

			pField = .newField()
			With pField
				.Name = "L6R3_6_1"
				.FType = SAFTypeLibNET.SAFDataType.dtLongText
				.set_Attributes(ISAFFieldAttributeEnum.seFieldNoAudit, True)
			End With
			.Add(pField)

			pField = .newField()
			With pField
				.Name = "L6R3_6_2"
				.FType = SAFTypeLibNET.SAFDataType.dtLongText
				.set_Attributes(ISAFFieldAttributeEnum.seFieldNoAudit, True)
			End With
			.Add(pField)

			pField = .newField()
			With pField
				.Name = "L6R3_7"
				.FType = SAFTypeLibNET.SAFDataType.dtLongText
				.set_Attributes(ISAFFieldAttributeEnum.seFieldNoAudit, True)
			End With
			.Add(pField)

			pField = .newField()
			With pField
				.Name = "L6R4"
				.FType = SAFTypeLibNET.SAFDataType.dtLongText
				.set_Attributes(ISAFFieldAttributeEnum.seFieldNoAudit, True)
			End With
			.Add(pField)

			pField = .newField()
			With pField
				.Name = "L6R5"
				.FType = SAFTypeLibNET.SAFDataType.dtLongText
				.set_Attributes(ISAFFieldAttributeEnum.seFieldNoAudit, True)
			End With
			.Add(pField)

			pField = .newField()
			With pField
				.Name = "L6R5_1"
				.FType = SAFTypeLibNET.SAFDataType.dtLongText
				.set_Attributes(ISAFFieldAttributeEnum.seFieldNoAudit, True)
			End With
			.Add(pField)

			pField = .newField()
			With pField
				.Name = "L6R5_2"
				.FType = SAFTypeLibNET.SAFDataType.dtLongText
				.set_Attributes(ISAFFieldAttributeEnum.seFieldNoAudit, True)
			End With
			.Add(pField)

			pField = .newField()
			With pField
				.Name = "L6R5_3"
				.FType = SAFTypeLibNET.SAFDataType.dtLongText
				.set_Attributes(ISAFFieldAttributeEnum.seFieldNoAudit, True)
			End With
			.Add(pField)

			pField = .newField()
			With pField
				.Name = "L6R7"
				.FType = SAFTypeLibNET.SAFDataType.dtLongText
				.set_Attributes(ISAFFieldAttributeEnum.seFieldNoAudit, True)
			End With
			.Add(pField)

			pField = .newField()
			With pField
				.Name = "L6R8"
				.FType = SAFTypeLibNET.SAFDataType.dtLongText
				.set_Attributes(ISAFFieldAttributeEnum.seFieldNoAudit, True)
			End With
			.Add(pField)

			pField = .newField()
			With pField
				.Name = "L6R9"
				.FType = SAFTypeLibNET.SAFDataType.dtLongText
				.set_Attributes(ISAFFieldAttributeEnum.seFieldNoAudit, True)
			End With
			.Add(pField)

			pField = .newField()
			With pField
				.Name = "L6T1V10"
				.FType = SAFTypeLibNET.SAFDataType.dtLongText
				.set_Attributes(ISAFFieldAttributeEnum.seFieldNoAudit, True)
			End With
			.Add(pField)

			pField = .newField()
			With pField
				.Name = "L6T4V6"
				.FType = SAFTypeLibNET.SAFDataType.dtLongText
				.set_Attributes(ISAFFieldAttributeEnum.seFieldNoAudit, True)
			End With
			.Add(pField)

			pField = .newField()
			With pField
				.Name = "L6T5V10"
				.FType = SAFTypeLibNET.SAFDataType.dtLongText
				.set_Attributes(ISAFFieldAttributeEnum.seFieldNoAudit, True)
			End With
			.Add(pField)

			pField = .newField()
			With pField
				.Name = "L6T6_1V10"
				.FType = SAFTypeLibNET.SAFDataType.dtLongText
				.set_Attributes(ISAFFieldAttributeEnum.seFieldNoAudit, True)
			End With
			.Add(pField)

			pField = .newField()
			With pField
				.Name = "L6T6V9"
				.FType = SAFTypeLibNET.SAFDataType.dtLongText
				.set_Attributes(ISAFFieldAttributeEnum.seFieldNoAudit, True)
			End With
			.Add(pField)

			pField = .newField()
			With pField
				.Name = "L6T7V1"
				.FType = SAFTypeLibNET.SAFDataType.dtLongText
				.set_Attributes(ISAFFieldAttributeEnum.seFieldNoAudit, True)
			End With
			.Add(pField)

			pField = .newField()
			With pField
				.Name = "L6T7V2"
				.FType = SAFTypeLibNET.SAFDataType.dtLongText
				.set_Attributes(ISAFFieldAttributeEnum.seFieldNoAudit, True)
			End With
			.Add(pField)

			pField = .newField()
			With pField
				.Name = "L6T7V3"
				.FType = SAFTypeLibNET.SAFDataType.dtLongText
				.set_Attributes(ISAFFieldAttributeEnum.seFieldNoAudit, True)
			End With
			.Add(pField)

			pField = .newField()
			With pField
				.Name = "L6T7V4"
				.FType = SAFTypeLibNET.SAFDataType.dtLongText
				.set_Attributes(ISAFFieldAttributeEnum.seFieldNoAudit, True)
			End With
			.Add(pField)

			pField = .newField()
			With pField
				.Name = "L6T7V5"
				.FType = SAFTypeLibNET.SAFDataType.dtLongText
				.set_Attributes(ISAFFieldAttributeEnum.seFieldNoAudit, True)
			End With
			.Add(pField)

			pField = .newField()
			With pField
				.Name = "L7K"
				.FType = SAFTypeLibNET.SAFDataType.dtLongText
				.set_Attributes(ISAFFieldAttributeEnum.seFieldNoAudit, True)
			End With
			.Add(pField)

			pField = .newField()
			With pField
				.Name = "L7KD1"
				.FType = SAFTypeLibNET.SAFDataType.dtLongText
				.set_Attributes(ISAFFieldAttributeEnum.seFieldNoAudit, True)
			End With
			.Add(pField)

			pField = .newField()
			With pField
				.Name = "L7KF1"
				.FType = SAFTypeLibNET.SAFDataType.dtLongText
				.set_Attributes(ISAFFieldAttributeEnum.seFieldNoAudit, True)
			End With
			.Add(pField)

			pField = .newField()
			With pField
				.Name = "L7KK1"
				.FType = SAFTypeLibNET.SAFDataType.dtLongText
				.set_Attributes(ISAFFieldAttributeEnum.seFieldNoAudit, True)
			End With
			.Add(pField)

			pField = .newField()
			With pField
				.Name = "L7KT"
				.FType = SAFTypeLibNET.SAFDataType.dtLongText
				.set_Attributes(ISAFFieldAttributeEnum.seFieldNoAudit, True)
			End With
			.Add(pField)

			pField = .newField()
			With pField
				.Name = "L7R10"
				.FType = SAFTypeLibNET.SAFDataType.dtLongText
				.set_Attributes(ISAFFieldAttributeEnum.seFieldNoAudit, True)
			End With
			.Add(pField)

			pField = .newField()
			With pField
				.Name = "L7R10_1"
				.FType = SAFTypeLibNET.SAFDataType.dtLongText
				.set_Attributes(ISAFFieldAttributeEnum.seFieldNoAudit, True)
			End With
			.Add(pField)

			pField = .newField()
			With pField
				.Name = "L7R11"
				.FType = SAFTypeLibNET.SAFDataType.dtLongText
				.set_Attributes(ISAFFieldAttributeEnum.seFieldNoAudit, True)
			End With
			.Add(pField)

			pField = .newField()
			With pField
				.Name = "L7R11_1"
				.FType = SAFTypeLibNET.SAFDataType.dtLongText
				.set_Attributes(ISAFFieldAttributeEnum.seFieldNoAudit, True)
			End With
			.Add(pField)

			pField = .newField()
			With pField
				.Name = "L7R14"
				.FType = SAFTypeLibNET.SAFDataType.dtLongText
				.set_Attributes(ISAFFieldAttributeEnum.seFieldNoAudit, True)
			End With
			.Add(pField)

			pField = .newField()
			With pField
				.Name = "L7R15"
				.FType = SAFTypeLibNET.SAFDataType.dtLongText
				.set_Attributes(ISAFFieldAttributeEnum.seFieldNoAudit, True)
			End With
			.Add(pField)

			pField = .newField()
			With pField
				.Name = "L7R2"
				.FType = SAFTypeLibNET.SAFDataType.dtLongText
				.set_Attributes(ISAFFieldAttributeEnum.seFieldNoAudit, True)
			End With
			.Add(pField)

			pField = .newField()
			With pField
				.Name = "L7R3"
				.FType = SAFTypeLibNET.SAFDataType.dtLongText
				.set_Attributes(ISAFFieldAttributeEnum.seFieldNoAudit, True)
			End With
			.Add(pField)

			pField = .newField()
			With pField
				.Name = "L7R5"
				.FType = SAFTypeLibNET.SAFDataType.dtLongText
				.set_Attributes(ISAFFieldAttributeEnum.seFieldNoAudit, True)
			End With
			.Add(pField)

			pField = .newField()
			With pField
				.Name = "L7R6"
				.FType = SAFTypeLibNET.SAFDataType.dtLongText
				.set_Attributes(ISAFFieldAttributeEnum.seFieldNoAudit, True)
			End With
			.Add(pField)

			pField = .newField()
			With pField
				.Name = "L7R7_1"
				.FType = SAFTypeLibNET.SAFDataType.dtLongText
				.set_Attributes(ISAFFieldAttributeEnum.seFieldNoAudit, True)
			End With
			.Add(pField)

			pField = .newField()
			With pField
				.Name = "L7R8"
				.FType = SAFTypeLibNET.SAFDataType.dtLongText
				.set_Attributes(ISAFFieldAttributeEnum.seFieldNoAudit, True)
			End With
			.Add(pField)

			pField = .newField()
			With pField
				.Name = "L7R9"
				.FType = SAFTypeLibNET.SAFDataType.dtLongText
				.set_Attributes(ISAFFieldAttributeEnum.seFieldNoAudit, True)
			End With
			.Add(pField)

			pField = .newField()
			With pField
				.Name = "L7T1D1"
				.FType = SAFTypeLibNET.SAFDataType.dtLongText
				.set_Attributes(ISAFFieldAttributeEnum.seFieldNoAudit, True)
			End With
			.Add(pField)

			pField = .newField()
			With pField
				.Name = "L7T1F1"
				.FType = SAFTypeLibNET.SAFDataType.dtLongText
				.set_Attributes(ISAFFieldAttributeEnum.seFieldNoAudit, True)
			End With
			.Add(pField)

			pField = .newField()
			With pField
				.Name = "L7T1K1"
				.FType = SAFTypeLibNET.SAFDataType.dtLongText
				.set_Attributes(ISAFFieldAttributeEnum.seFieldNoAudit, True)
			End With
			.Add(pField)

			pField = .newField()
			With pField
				.Name = "L7T1R8"
				.FType = SAFTypeLibNET.SAFDataType.dtLongText
				.set_Attributes(ISAFFieldAttributeEnum.seFieldNoAudit, True)
			End With
			.Add(pField)

			pField = .newField()
			With pField
				.Name = "L7T1T"
				.FType = SAFTypeLibNET.SAFDataType.dtLongText
				.set_Attributes(ISAFFieldAttributeEnum.seFieldNoAudit, True)
			End With
			.Add(pField)

			pField = .newField()
			With pField
				.Name = "L7T2AV11"
				.FType = SAFTypeLibNET.SAFDataType.dtLongText
				.set_Attributes(ISAFFieldAttributeEnum.seFieldNoAudit, True)
			End With
			.Add(pField)

			pField = .newField()
			With pField
				.Name = "L7T2V10"
				.FType = SAFTypeLibNET.SAFDataType.dtLongText
				.set_Attributes(ISAFFieldAttributeEnum.seFieldNoAudit, True)
			End With
			.Add(pField)

			pField = .newField()
			With pField
				.Name = "L7T3V9"
				.FType = SAFTypeLibNET.SAFDataType.dtLongText
				.set_Attributes(ISAFFieldAttributeEnum.seFieldNoAudit, True)
			End With
			.Add(pField)

			pField = .newField()
			With pField
				.Name = "L7T4V6"
				.FType = SAFTypeLibNET.SAFDataType.dtLongText
				.set_Attributes(ISAFFieldAttributeEnum.seFieldNoAudit, True)
			End With
			.Add(pField)

			pField = .newField()
			With pField
				.Name = "L7T5R8"
				.FType = SAFTypeLibNET.SAFDataType.dtLongText
				.set_Attributes(ISAFFieldAttributeEnum.seFieldNoAudit, True)
			End With
			.Add(pField)

			pField = .newField()
			With pField
				.Name = "L7T5R9"
				.FType = SAFTypeLibNET.SAFDataType.dtLongText
				.set_Attributes(ISAFFieldAttributeEnum.seFieldNoAudit, True)
			End With
			.Add(pField)

			pField = .newField()
			With pField
				.Name = "XVAFMAKS"
				.FType = SAFTypeLibNET.SAFDataType.dtLongText
				.set_Attributes(ISAFFieldAttributeEnum.seFieldNoAudit, True)
			End With
			.Add(pField)

			pField = .newField()
			With pField
				.Name = "XVASMAKS"
				.FType = SAFTypeLibNET.SAFDataType.dtLongText
				.set_Attributes(ISAFFieldAttributeEnum.seFieldNoAudit, True)
			End With
			.Add(pField)

			pField = .newField()
			With pField
				.Name = "XVKMAKS"
				.FType = SAFTypeLibNET.SAFDataType.dtLongText
				.set_Attributes(ISAFFieldAttributeEnum.seFieldNoAudit, True)
			End With
			.Add(pField)

			pField = .newField()
			With pField
				.Name = "XVPMAKS"
				.FType = SAFTypeLibNET.SAFDataType.dtLongText
				.set_Attributes(ISAFFieldAttributeEnum.seFieldNoAudit, True)
			End With
			.Add(pField)

			pField = .newField()
			With pField
				.Name = "XVSMAKS"
				.FType = SAFTypeLibNET.SAFDataType.dtLongText
				.set_Attributes(ISAFFieldAttributeEnum.seFieldNoAudit, True)
			End With
			.Add(pField)

			pField = .newField()
			With pField
				.Name = "XVTMAKS"
				.FType = SAFTypeLibNET.SAFDataType.dtLongText
				.set_Attributes(ISAFFieldAttributeEnum.seFieldNoAudit, True)
			End With
			.Add(pField)

			' IDWPTAXRETURN is a required integer foreign key with a secondary index. That index
			' is the one described as I_WPTaxRetExtras2_09_IDWPTAXRETURN in the AssociatedParams
			' attribute, so renaming the field means updating both places.
			pField = .newField()
			With pField
				.Name = "IDWPTAXRETURN"
				.FType = SAFTypeLibNET.SAFDataType.dtInteger
				.set_Attributes(ISAFFieldAttributeEnum.seFieldRequired, True)
				.set_Attributes(ISAFFieldAttributeEnum.seFieldIsForeignKey, True)
				.IndexType = IndexTypeEnum.seIndexSecondary
			End With
			.Add(pField)

			' IDWPTAXRETEXTRAS_09 is also a required integer foreign key, but no index is declared
			' for it, and it does not appear in the AssociatedParams description.
			pField = .newField()
			With pField
				.Name = "IDWPTAXRETEXTRAS_09"
				.FType = SAFTypeLibNET.SAFDataType.dtInteger
				.set_Attributes(ISAFFieldAttributeEnum.seFieldRequired, True)
				.set_Attributes(ISAFFieldAttributeEnum.seFieldIsForeignKey, True)
			End With
			.Add(pField)

			' One-to-one link field that resolves to a WPTAXRETURN object. It follows the link
			' attribute and uses the local IDWPTAXRETURN value to match the linked object's ID.
			pField = .newField()
			With pField
				.Name = "WPTAXRETURN"
				.FType = SAFTypeLibNET.SAFDataType.dtOneToOne
				.LinkObject = "WPTAXRETURN"
				.LinkAttributes = LinkAttributeEnum.seLinkFollowAttr
				' The query filters the linked object on its ID. The LinkProperty below pairs the
				' linked property name "ID" with the local field name "IDWPTAXRETURN" that
				' supplies the value.
				.LinkQuery = "ID=<?>"
				With .LinkProperty
					.Name = "ID"
					.Value = "IDWPTAXRETURN"
				End With
			End With
			.Add(pField)

			' Second one-to-one link, built the same way: the WPTAXRETEXTRAS_09 object whose ID
			' equals this record's IDWPTAXRETEXTRAS_09. Dotted field paths such as
			' "WPTAXRETEXTRAS_09.X" in the Field setter go through link fields like this one.
			pField = .newField()
			With pField
				.Name = "WPTAXRETEXTRAS_09"
				.FType = SAFTypeLibNET.SAFDataType.dtOneToOne
				.LinkObject = "WPTAXRETEXTRAS_09"
				.LinkAttributes = LinkAttributeEnum.seLinkFollowAttr
				.LinkQuery = "ID=<?>"
				With .LinkProperty
					.Name = "ID"
					.Value = "IDWPTAXRETEXTRAS_09"
				End With
			End With
			.Add(pField)

		End With

		' Sets the source query only after the fields exist. A later assignment through the Query
		' property replaces it.
		Me.mData.Query = "SELECT * FROM WPTAXRETEXTRAS2_09"
	End Sub

#Region " ISAFObject Interface "

	''' <summary>
	''' Fixed type name reported for this object type. It does not depend on mData.
	''' </summary>
	Private ReadOnly Property SAFType() As String Implements SAFTypeLibNET.ISAFObject.SAFType
		Get
			Return "WPTaxRetExtras2_09"
		End Get
	End Property

	''' <summary>
	''' Initialisation is delegated entirely to mData, so it relies on InitFields having already
	''' declared the fields and query.
	''' </summary>
	Private Function Init() As Boolean Implements SAFTypeLibNET.ISAFObject.Init
		Return Me.mData.Init()
	End Function

	''' <summary>
	''' Adds a new record through mData. No field defaults are filled in here, so required fields
	''' such as ID, SYS_FLAGS and the two foreign keys must be set by the caller before Update.
	''' </summary>
	Private Function AddNew() As Boolean Implements SAFTypeLibNET.ISAFObject.AddNew
		Dim res As Boolean

		res = Me.mData.AddNew()

		Return res
	End Function

	''' <summary>
	''' Saves through mData. Whatever the inner object's validation returns is passed straight back
	''' to the caller.
	''' </summary>
	Private Function Update() As Boolean Implements SAFTypeLibNET.ISAFObject.Update
		Dim res As Boolean
		res = Me.mData.Update()
		Return res
	End Function

	''' <summary>
	''' Discards pending edits in mData.
	''' </summary>
	Private Function CancelUpdate() As Boolean Implements SAFTypeLibNET.ISAFObject.CancelUpdate
		Return Me.mData.CancelUpdate()
	End Function

	''' <summary>
	''' Deletes the current record through mData.
	''' </summary>
	Private Function Delete() As Boolean Implements SAFTypeLibNET.ISAFObject.Delete
		Return Me.mData.Delete()
	End Function

	''' <summary>
	''' Relative move by off records, optionally from the start bookmark. Both arguments go to mData
	''' unchanged.
	''' </summary>
	Private Function Move(ByVal off As Integer, Optional ByVal start As Object = Nothing) As Boolean Implements SAFTypeLibNET.ISAFObject.Move
		Return Me.mData.Move(off, start)
	End Function

	''' <summary>
	''' FirstRec, LastRec, PrevRec and NextRec only forward to mData. BOF and EOF below report the
	''' resulting position.
	''' </summary>
	Private Function FirstRec() As Boolean Implements SAFTypeLibNET.ISAFObject.FirstRec
		Return Me.mData.FirstRec
	End Function

	Private Function LastRec() As Boolean Implements SAFTypeLibNET.ISAFObject.LastRec
		Return Me.mData.LastRec
	End Function

	Private Function PrevRec() As Boolean Implements SAFTypeLibNET.ISAFObject.PrevRec
		Return Me.mData.PrevRec
	End Function

	Private Function NextRec() As Boolean Implements SAFTypeLibNET.ISAFObject.NextRec
		Return Me.mData.NextRec
	End Function

	''' <summary>
	''' Record count as reported by mData.
	''' </summary>
	Private ReadOnly Property Count() As Integer Implements SAFTypeLibNET.ISAFObject.Count
		Get
			Return Me.mData.Count
		End Get
	End Property

	''' <summary>
	''' Re-runs the query through mData. The three flags are passed through with their defaults:
	''' memberQuery True, deep False, localQuery False.
	''' </summary>
	Private Function Requery(Optional ByVal memberQuery As Boolean = True, Optional ByVal deep As Boolean = False, Optional ByVal localQuery As Boolean = False) As Boolean Implements SAFTypeLibNET.ISAFObject.Requery
		Return Me.mData.Requery(memberQuery, deep, localQuery)
	End Function

	''' <summary>
	''' Searches with the vFind expression in the given direction, forward by default.
	''' </summary>
	Private Function Find(ByVal vFind As String, Optional ByVal direction As SAFTypeLibNET.SAFFindDirectionEnum = SAFTypeLibNET.SAFFindDirectionEnum.FIND_FORWARD) As Boolean Implements SAFTypeLibNET.ISAFObject.Find
		Return Me.mData.Find(vFind, direction)
	End Function

	''' <summary>
	''' Replaces the inner structure with newFields. This can discard the layout set up by
	''' InitFields.
	''' </summary>
	Private Function ChangeStructure(ByVal newFields As SAFTypeLibNET.ISAFFields) As Boolean Implements SAFTypeLibNET.ISAFObject.ChangeStructure
		Return Me.mData.ChangeStructure(newFields)
	End Function

	''' <summary>
	''' Link property of the inner object. It is distinct from the link fields declared in
	''' InitFields.
	''' </summary>
	Private ReadOnly Property LinkProperty() As SAFTypeLibNET.ISAFProperty Implements SAFTypeLibNET.ISAFObject.LinkProperty
		Get
			Return Me.mData.LinkProperty
		End Get
	End Property

	''' <summary>
	''' Bulk read through mData. rows = -1 is the default row count, and start, fields and
	''' includeBookmarks go through unchanged.
	''' </summary>
	Private Function GetRows(Optional ByVal rows As Integer = -1, Optional ByVal start As Object = Nothing, Optional ByVal fields As Object = Nothing, Optional ByVal includeBookmarks As Boolean = True) As Object Implements SAFTypeLibNET.ISAFObject.GetRows
		Return Me.mData.GetRows(rows, start, fields, includeBookmarks)
	End Function

	''' <summary>
	''' Returns mData's field collection itself. Changes made through it therefore alter the live
	''' layout that InitFields built.
	''' </summary>
	Private ReadOnly Property Fields() As SAFTypeLibNET.ISAFFields Implements SAFTypeLibNET.ISAFObject.Fields
		Get
			Return Me.mData.Fields
		End Get
	End Property

	''' <summary>
	''' Routes the let-style setter through the Field property, so both entry points share the same
	''' dispatch rules.
	''' </summary>
	Private Sub let_Field(ByVal pIndex As String, ByVal pValue As Object) Implements SAFTypeLibNET.ISAFObject.let_Field
		Field(pIndex) = pValue
	End Sub

	''' <summary>
	''' Reading forwards to mData as given. Writing picks one of three paths based on the value and
	''' the index.
	''' </summary>
	Private Property Field(ByVal pIndex As String) As Object Implements SAFTypeLibNET.ISAFObject.Field
		Get
			Return Me.mData.Field(pIndex)
		End Get
		Set(ByVal Value As Object)
			' Objects other than strings are handed over with an object-reference assignment.
			' Strings and value types fall through to the branches below.
			If IsReference(Value) AndAlso Not TypeOf Value Is String Then
				Me.mData.Field(pIndex) = Value
			ElseIf InStr(1, pIndex, ".") > 0 Then
				' Before writing through a link, recursion and explicit attributes are switched on
				' for mData. Nothing in this class switches them off again.
				Me.mData.let_Attributes(SAFTypeLibNET.ISAFObjectAttributeEnum.seObjectAttributeRecurse Or SAFTypeLibNET.ISAFObjectAttributeEnum.seObjectAttributeExplicit, True)
				' The path is split only at the first dot. For "WPTAXRETURN.ID", pPos is 12, Left
				' gives "WPTAXRETURN" and Mid gives "ID". For "A.B.C", the remainder "B.C" is
				' passed whole to the linked object's own Field setter.
				Dim pPos As Integer = InStr(1, pIndex, ".")
				' The value of the part before the dot must be an ISAFObject, as the one-to-one
				' link fields are. For a plain field the CType conversion fails.
				CType(Me.mData.Field(Left(pIndex, pPos - 1)), SAFTypeLibNET.ISAFObject).Field(Mid(pIndex, pPos + 1)) = Value
			Else
				' Plain, undotted names with non-object values are written through let_Field.
				Me.mData.let_Field(pIndex, Value)
			End If
		End Set
	End Property

	''' <summary>
	''' Sort order is kept by mData.
	''' </summary>
	Private Property Order() As String Implements SAFTypeLibNET.ISAFObject.Order
		Get
			Return Me.mData.Order
		End Get
		Set(ByVal Value As String)
			Me.mData.Order = Value
		End Set
	End Property

	''' <summary>
	''' Filter is kept by mData.
	''' </summary>
	Private Property Filter() As String Implements SAFTypeLibNET.ISAFObject.Filter
		Get
			Return Me.mData.Filter
		End Get
		Set(ByVal Value As String)
			Me.mData.Filter = Value
		End Set
	End Property

	''' <summary>
	''' Reading gives mData's current query, initially "SELECT * FROM WPTAXRETEXTRAS2_09" from
	''' InitFields. Setting replaces it directly.
	''' </summary>
	Private Property Query() As String Implements SAFTypeLibNET.ISAFObject.Query
		Get
			Return Me.mData.Query
		End Get
		Set(ByVal Value As String)
			Me.mData.Query = Value
		End Set
	End Property

	''' <summary>
	''' Beginning-of-set flag from mData.
	''' </summary>
	Private ReadOnly Property BOF() As Boolean Implements SAFTypeLibNET.ISAFObject.BOF
		Get
			Return Me.mData.BOF
		End Get
	End Property

	''' <summary>
	''' End-of-set flag from mData.
	''' </summary>
	Private ReadOnly Property EOF() As Boolean Implements SAFTypeLibNET.ISAFObject.EOF
		Get
			Return Me.mData.EOF
		End Get
	End Property

	''' <summary>
	''' The result matches mData.IsValid, but a failure also stores the inner error text in
	''' mErrorDescription. That makes the text available through the ErrorDescription attribute,
	''' which otherwise returns that field rather than asking mData.
	''' </summary>
	Private ReadOnly Property IsValid() As Boolean Implements SAFTypeLibNET.ISAFObject.IsValid
		Get
			Dim tempIsValid As Boolean
			tempIsValid = Me.mData.IsValid
			If Not tempIsValid Then
				' The text is read from mData's ErrorDescription attribute, not from this object's
				' own Attributes getter, which would only return the stored field.
				mErrorDescription = Me.mData.Attributes(SAFTypeLibNET.ISAFObjectAttributeEnum.seObjectAttributeErrorDescription)
				Return False
			ElseIf Me.mData.EOF Then
				' A valid inner object gives True both at EOF and elsewhere.
				Return True
			Else
				Return tempIsValid
			End If
		End Get
	End Property

	''' <summary>
	''' Bookmark of the current record in mData. Setting it moves mData to that record.
	''' </summary>
	Private Property Bookmark() As Object Implements SAFTypeLibNET.ISAFObject.Bookmark
		Get
			Return Me.mData.Bookmark
		End Get
		Set(ByVal Value As Object)
			Me.mData.Bookmark = Value
		End Set
	End Property

	''' <summary>
	''' Routes the let-style setter through the Attributes property, so both entry points share the
	''' same reference/value split.
	''' </summary>
	Private Sub let_Attributes(ByVal pIndex As SAFTypeLibNET.ISAFObjectAttributeEnum, ByVal pValue As Object) Implements SAFTypeLibNET.ISAFObject.let_Attributes
		Attributes(pIndex) = pValue
	End Sub

	''' <summary>
	''' The getter answers four attribute kinds itself and passes all others to mData. The setter
	''' never handles anything locally.
	''' </summary>
	Private Property Attributes(ByVal index As SAFTypeLibNET.ISAFObjectAttributeEnum) As Object Implements SAFTypeLibNET.ISAFObject.Attributes
		Get
			Select Case index
			' A new params object is built on every read, so changes a caller makes to the
			' returned object have no effect on later reads.
			Case SAFTypeLibNET.ISAFObjectAttributeEnum.seObjectAttributeAssociatedParams
				Dim pParams As Mellaria.SAF.SAFParamsTypeLib.ISAFParams
				pParams = Me.mSAFConnect.Parent.newISAFParams
				SAFServFunctions.ParamsValue(pParams, "Clustered") = "ID"
				SAFServFunctions.ParamsValue(pParams, "Primary") = "ID"
				' Describes the secondary index on IDWPTAXRETURN declared in InitFields. The index
				' name and its Field_1 entry must stay consistent with that field.
				SAFServFunctions.ParamsValue(pParams, "I_WPTaxRetExtras2_09_IDWPTAXRETURN", "Field_1") = "IDWPTAXRETURN"
				Return CType(pParams, Object)
			' Returns the text saved by the last failed IsValid, or "" if none has failed. mData's
			' own error attribute is not consulted here.
			Case SAFTypeLibNET.ISAFObjectAttributeEnum.seObjectAttributeErrorDescription
				Return Me.mErrorDescription
			' IsModified is reported as False whatever the inner object's state.
			Case SAFTypeLibNET.ISAFObjectAttributeEnum.seObjectAttributeIsModified
				Return False
			' IsNew is reported as False, including right after AddNew.
			Case SAFTypeLibNET.ISAFObjectAttributeEnum.seObjectAttributeIsNew
				Return False
			' Every other attribute kind is read from mData.
			Case Else
				Return Me.mData.Attributes(index)
			End Select
		End Get
		Set(ByVal Value As Object)
			' Same split as the Field setter: objects other than strings use object-reference
			' assignment, and everything else uses let_Attributes. There is no local handling, so
			' setting ErrorDescription here does not change mErrorDescription.
			If IsReference(Value) AndAlso Not TypeOf Value Is String Then
				Me.mData.Attributes(index) = Value
			Else
				Me.mData.let_Attributes(index, Value)
			End If
		End Set
	End Property

	''' <summary>
	''' Free-form tag kept by mData.
	''' </summary>
	Private Property Tag() As Object Implements SAFTypeLibNET.ISAFObject.Tag
		Get
			Return Me.mData.Tag
		End Get
		Set(ByVal Value As Object)
			Me.mData.Tag = Value
		End Set
	End Property

	''' <summary>
	''' Assigning the connection is the required first step. The inner object is created and
	''' initialised only when mData is still Nothing.
	''' </summary>
	Private Property SAFConnect() As SAFTypeLibNET.ISAFConnect Implements SAFTypeLibNET.ISAFObject.SAFConnect
		Get
			Return Me.mSAFConnect
		End Get
		Set(ByVal Value As SAFTypeLibNET.ISAFConnect)
			Me.mSAFConnect = Value
			' On a second assignment only mSAFConnect changes. mData keeps the connection it was
			' given at creation and its existing fields.
			If (Me.mData Is Nothing) Then
				Me.mData = Me.mSAFConnect.GetISAFObjectImpl()
				' Makes mData report this wrapper as its parent. This is independent of the Parent
				' property below.
				Me.mData.Parent = Me
				Me.mData.SAFConnect = Me.mSAFConnect
				' Runs after mData has both its parent and its connection, so the fields are
				' declared on a fully wired inner object.
				Me.InitFields()

			End If
		End Set
	End Property

	''' <summary>
	''' Stores the caller-supplied parent only. It is not passed to mData.
	''' </summary>
	Private Property Parent() As SAFTypeLibNET.ISAFObject Implements SAFTypeLibNET.ISAFObject.Parent
		Get
			Return Me.mParent
		End Get
		Set(ByVal Value As SAFTypeLibNET.ISAFObject)
			Me.mParent = Value
		End Set
	End Property

#End Region

End Class
