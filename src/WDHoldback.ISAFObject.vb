' Implements the ISAFObject interface for WDHoldback by passing almost every call to an inner
' implementation object, mData, which is created the first time SAFConnect is assigned. Until
' SAFConnect is set, mData is Nothing, so that assignment must come before any other call. Own
' behaviour appears in four places: AddNew runs OnAddNew after the inner add, the Field setter
' sends dotted names on to a sub-object, the Attributes getter answers several attribute kinds
' itself, and SAFConnect builds mData and runs InitFields. Option Compare Text makes string
' comparisons case-insensitive, but both InStr calls ask for Binary comparison explicitly.
Option Compare Text

Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.ServFunctions

Partial Public Class WDHoldback
	Implements ISAFObject
	
	Private ReadOnly Property ISAFObject_SAFType() As String Implements ISAFObject.SAFType
		
		Get
			
			' A fixed type name, not read from mData.
			ISAFObject_SAFType = "WDHoldback"
			
		End Get
		
	End Property
	
	Private Function ISAFObject_Init() As Boolean Implements ISAFObject.Init
        ' Like the other members that only forward, this fails if SAFConnect has not been assigned
        ' yet, because mData is still Nothing.
        ISAFObject_Init = mData.Init
	End Function
	
	Private Function ISAFObject_AddNew() As Boolean Implements ISAFObject.AddNew
		
		ISAFObject_AddNew = mData.AddNew
		
    ' OnAddNew runs whether mData.AddNew returned True or False, and it runs after the inner
    ' record has been added.
    OnAddNew()
    
  End Function
	
	Private Function ISAFObject_CancelUpdate() As Boolean Implements ISAFObject.CancelUpdate
		
        ISAFObject_CancelUpdate = mData.CancelUpdate()
		
	End Function
	
	Private Function ISAFObject_Move(ByVal off As Integer, Optional ByVal start As Object = Nothing) As Boolean Implements ISAFObject.Move
		
        ISAFObject_Move = mData.Move(off, start)
		
	End Function
	
	Private Function ISAFObject_FirstRec() As Boolean Implements ISAFObject.FirstRec
		
        ISAFObject_FirstRec = mData.FirstRec
		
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
	
	Private ReadOnly Property ISAFObject_Count() As Integer Implements ISAFObject.Count
		
		Get
			
            ISAFObject_Count = mData.Count
			
		End Get
		
	End Property
	
	Private Function ISAFObject_Requery(Optional ByVal memberQuery As Boolean = True, Optional ByVal deep As Boolean = False, Optional ByVal localQuery As Boolean = False) As Boolean Implements ISAFObject.Requery
		
        ISAFObject_Requery = mData.Requery(memberQuery, deep, localQuery)
		
	End Function
	
	''' <summary>
	''' If no direction is given, Nothing becomes the enum's zero value, and that value is passed
	''' on.
	''' </summary>
	Private Function ISAFObject_Find(ByVal vFind As String, Optional ByVal direction As Mellaria.SAF.SAFTypeLibNET.SAFFindDirectionEnum = Nothing) As Boolean Implements ISAFObject.Find
		
        ISAFObject_Find = mData.Find(vFind, direction)
		
	End Function
	
	Private Function ISAFObject_ChangeStructure(ByVal newFields As ISAFFields) As Boolean Implements ISAFObject.ChangeStructure
		
        ISAFObject_ChangeStructure = mData.ChangeStructure(newFields)
		
	End Function
	
	Private ReadOnly Property ISAFObject_LinkProperty() As ISAFProperty Implements ISAFObject.LinkProperty
		
		Get
			
			ISAFObject_LinkProperty = mData.LinkProperty
			
		End Get
		
	End Property
	
    ''' <summary>
    ''' The defaults, rows = -1 and includeBookmarks = True, are passed through unchanged; this
    ''' wrapper gives them no meaning of its own.
    ''' </summary>
    Private Function ISAFObject_GetRows(Optional ByVal rows As Integer = -1, Optional ByVal start As Object = Nothing, Optional ByVal fields As Object = Nothing, Optional ByVal includeBookmarks As Boolean = True) As Object Implements ISAFObject.GetRows
		
        ISAFObject_GetRows = mData.GetRows(rows, start, fields, includeBookmarks)
		
	End Function
	
	Private ReadOnly Property ISAFObject_Fields() As ISAFFields Implements ISAFObject.Fields
		
		Get
			
			ISAFObject_Fields = mData.Fields
			
		End Get
		
	End Property
	
	Private Sub ISAFObject_let_Field(ByVal pIndex As String, ByVal pValue As Object) Implements ISAFObject.let_Field
		' Routes through the Field property setter, so let_Field and Field assignment share the
		' same three-way dispatch.
		ISAFObject_Field(pIndex) = pValue
	End Sub
	
    Private Property ISAFObject_Field(ByVal pIndex As String) As Object Implements ISAFObject.Field
        Get
            ISAFObject_Field = mData.Field(pIndex)
        End Get
        Set(ByVal Value As Object)
            ' Object references other than strings are assigned as references, with no dotted-name
            ' handling. An object value under "A.B" is therefore stored as field "A.B" on mData
            ' and not sent to a sub-object.
            If IsReference(Value) AndAlso Not TypeOf Value Is String Then
                mData.Field(pIndex) = Value
            ElseIf InStr(1, pIndex, ".", CompareMethod.Binary) > 0 Then
                ' Before the write is forwarded, the saffield attribute of mData is set to True.
                mData.let_Attributes(ISAFObjectAttributeEnum.saffield, True)
                ' Only the first dot splits the name. For "IDWRPERSON.NAME", p is 11, the
                ' sub-object is read from field "IDWRPERSON" and "NAME" is assigned on it. Any
                ' further dots travel in the remainder and are left to the sub-object.
                Dim p As Integer = InStr(1, pIndex, ".", CompareMethod.Binary)
                ' If the field holds something that is not an ISAFObject, CType throws
                ' InvalidCastException. If the field is Nothing, the next line throws
                ' NullReferenceException.
                Dim subObject As ISAFObject = CType(mData.Field(Left(pIndex, p - 1)), ISAFObject)
                subObject.Field(Mid(pIndex, p + 1)) = Value
            Else
                ' Strings and value types with no dot go to mData's let-style setter.
                mData.let_Field(pIndex, Value)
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
	
	Private Property ISAFObject_Bookmark() As Object Implements ISAFObject.Bookmark
		
		Get
			
			ISAFObject_Bookmark = mData.Bookmark
			
		End Get
		
		Set(ByVal Value As Object)
			
			mData.Bookmark = Value
			
		End Set
		
	End Property
	
	Private Sub ISAFObject_let_Attributes(ByVal pIndex As ISAFObjectAttributeEnum, ByVal pValue As Object) Implements ISAFObject.let_Attributes
		ISAFObject_Attributes(pIndex) = pValue
	End Sub
	
    Private Property ISAFObject_Attributes(ByVal index As ISAFObjectAttributeEnum) As Object Implements ISAFObject.Attributes
        Get
			
			Select Case index
				
				Case ISAFObjectAttributeEnum.saftype_Owner
					' Builds a new params object on every read, using the connection's parent.
					' Each I_WDHoldback_* entry maps a reference to its field name under the
					' "Field_1" key, and IDREF is given as both the clustered and the primary key.
					Dim theParams As ISAFParams = mSAFConnect.Parent.newISAFParams
					SAFServFunctions.ParamsValue(theParams, "I_WDHoldback_IDWRPERSON", "Field_1") = "IDWRPERSON"
					SAFServFunctions.ParamsValue(theParams, "I_WDHoldback_IDEXPENSEACCOUNT", "Field_1") = "IDEXPENSEACCOUNT"
					SAFServFunctions.ParamsValue(theParams, "I_WDHoldback_IDINTERIMACCOUNT", "Field_1") = "IDINTERIMACCOUNT"
					SAFServFunctions.ParamsValue(theParams, "I_WDHoldback_IDPAYOUTDOCTYPE", "Field_1") = "IDPAYOUTDOCTYPE"
					SAFServFunctions.ParamsValue(theParams, "I_WDHoldback_IDPAYOUTDOCSERIES", "Field_1") = "IDPAYOUTDOCSERIES"
					SAFServFunctions.ParamsValue(theParams, "Clustered") = "IDREF"
					SAFServFunctions.ParamsValue(theParams, "Primary") = "IDREF"
					ISAFObject_Attributes = theParams
					
				Case ISAFObjectAttributeEnum.saftype_RelActions
					' Relation table of 39 rows by 3 columns. Column 0 is a related object type,
					' column 1 is that type's field that refers to this record, and column 2 is a
					' flag that is True only for rows 4, 10 and 30. Some types appear more than
					' once with different fields, for example GDocRel twice and VPIBalanceDoc
					' three times. A new row needs a higher nrOfReferences, or the assignment
					' throws IndexOutOfRangeException.
					Const nrOfReferences As Integer = 39
					' VB array bounds are upper indexes, so (38, 2) gives 39 × 3 elements.
					Dim result(nrOfReferences - 1, 2) As Object
					result(0, 0) = "WDocumentRow"
					result(0, 1) = "IDWDOCUMENT"
					result(0, 2) = False
					result(1, 0) = "WQReportRow"
					result(1, 1) = "IDWDOCUMENT"
					result(1, 2) = False
					result(2, 0) = "WPPayoutRow"
					result(2, 1) = "IDWDOCUMENT"
					result(2, 2) = False
					result(3, 0) = "WRSchedulePerson"
					result(3, 1) = "IDWDOCUMENT"
					result(3, 2) = False
					result(4, 0) = "VDVoucherRow"
					result(4, 1) = "IDSOURCEDOC"
					result(4, 2) = True
					result(5, 0) = "GRComment"
					result(5, 1) = "IDGDOCUMENT"
					result(5, 2) = False
					result(6, 0) = "GDocRel"
					result(6, 1) = "IDPREVDOC"
					result(6, 2) = False
					result(7, 0) = "GDocRel"
					result(7, 1) = "IDNEXTDOC"
					result(7, 2) = False
					result(8, 0) = "GDTax"
					result(8, 1) = "IDGDOCUMENT"
					result(8, 2) = False
					result(9, 0) = "BBooking"
					result(9, 1) = "IDDOC"
					result(9, 2) = False
					result(10, 0) = "BDBookingO"
					result(10, 1) = "IDSOURCEDOC"
					result(10, 2) = True
					result(11, 0) = "BTBooking"
					result(11, 1) = "IDDOC"
					result(11, 2) = False
					result(12, 0) = "BPBookingRow"
					result(12, 1) = "IDDOC"
					result(12, 2) = False
					result(13, 0) = "BPDaybookRow"
					result(13, 1) = "IDGDOCUMENT"
					result(13, 2) = False
					result(14, 0) = "VPBalanceVoucher"
					result(14, 1) = "IDGDOCUMENT"
					result(14, 2) = False
					result(15, 0) = "VPBalanceDoc"
					result(15, 1) = "IDGDOCUMENT"
					result(15, 2) = False
					result(16, 0) = "VPIBalanceRow"
					result(16, 1) = "IDGDOCUMENT"
					result(16, 2) = False
					result(17, 0) = "VPIBalanceDoc"
					result(17, 1) = "IDGDOCUMENT"
					result(17, 2) = False
					result(18, 0) = "VPIBalanceDoc"
					result(18, 1) = "IDSOURCEDOC"
					result(18, 2) = False
					result(19, 0) = "VPIBalanceDoc"
					result(19, 1) = "IDSDINVOICE"
					result(19, 2) = False
					result(20, 0) = "VPIMadeOutVoucher"
					result(20, 1) = "IDGDOCUMENT"
					result(20, 2) = False
					result(21, 0) = "VPIMadeOutDoc"
					result(21, 1) = "IDGDOCUMENT"
					result(21, 2) = False
					result(22, 0) = "VPIMadeOutPenalty"
					result(22, 1) = "IDGDOCUMENT"
					result(22, 2) = False
					result(23, 0) = "VPFlowRow"
					result(23, 1) = "IDGDOCUMENT"
					result(23, 2) = False
					result(24, 0) = "VPFlowDoc"
					result(24, 1) = "IDGDOCUMENT"
					result(24, 2) = False
					result(25, 0) = "VPSettlVoucher"
					result(25, 1) = "IDGDOCUMENT"
					result(25, 2) = False
					result(26, 0) = "VPSettlDoc"
					result(26, 1) = "IDGDOCUMENT"
					result(26, 2) = False
					result(27, 0) = "SAFBTransaction"
					result(27, 1) = "IDSOURCEDOC"
					result(27, 2) = False
					result(28, 0) = "SAFBTransaction"
					result(28, 1) = "IDGDOCUMENT"
					result(28, 2) = False
					result(29, 0) = "VPTelebankRow"
					result(29, 1) = "IDGDOCUMENT"
					result(29, 2) = False
					result(30, 0) = "DOPosition"
					result(30, 1) = "IDGDOCUMENT"
					result(30, 2) = True
					result(31, 0) = "DDStoreDRow"
					result(31, 1) = "IDGDOCUMENT"
					result(31, 2) = False
					result(32, 0) = "DDStoreDRow"
					result(32, 1) = "IDDOC"
					result(32, 2) = False
					result(33, 0) = "SAFNoteRow"
					result(33, 1) = "IDGDOCUMENT"
					result(33, 2) = False
					result(34, 0) = "SAFNote"
					result(34, 1) = "IDGDOCUMENT"
					result(34, 2) = False
					result(35, 0) = "GDDraft"
					result(35, 1) = "IDCREATEDDOC1"
					result(35, 2) = False
					result(36, 0) = "GDDraft"
					result(36, 1) = "IDCREATEDDOC2"
					result(36, 2) = False
					result(37, 0) = "BPGLedgerRow"
					result(37, 1) = "IDGDOCUMENT"
					result(37, 2) = False
					result(38, 0) = "VPIKMDInf"
					result(38, 1) = "IDGDOCUMENT"
					result(38, 2) = False
					Return result
					
				Case ISAFObjectAttributeEnum.saftype_ErrorDescription
                    ' Read from this class's own mErrorDescription field, not from mData.
                    Return mErrorDescription
					
				Case ISAFObjectAttributeEnum.saftype_DeleteResult
                    ' The DeleteResult and IsDeleted answers are fixed at False here and never
                    ' reach mData.
                    Return False
					
				Case ISAFObjectAttributeEnum.saftype_IsDeleted
                    Return False
					
				Case ISAFObjectAttributeEnum.saftype_RelResult
                    ' Returns the fixed value 3120 without asking mData.
                    Return 3120
					
				Case Else
                    ' Every attribute kind not handled above is answered by mData.
                    Return mData.Attributes(index)
					
			End Select
			
		End Get
		
        Set(ByVal Value As Object)
            ' Same split as the Field setter: non-string object references are assigned by
            ' reference, and everything else uses let_Attributes.
            If IsReference(Value) AndAlso Not TypeOf Value Is String Then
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
	
	Private Property ISAFObject_SAFConnect() As ISAFConnect Implements ISAFObject.SAFConnect
		
		Get
			
			ISAFObject_SAFConnect = mSAFConnect
			
		End Get
		
		Set(ByVal Value As ISAFConnect)
			
			' Stored first, because the block below calls GetISAFObjectImpl on this connection.
			mSAFConnect = Value
			
            ' Only the first assignment creates mData. Later assignments replace mSAFConnect only,
            ' and the existing mData keeps the connection it was given.
            If mData Is Nothing Then
                mData = mSAFConnect.GetISAFObjectImpl()
                ' Links the inner object back to this wrapper, which is distinct from the Parent
                ' this class keeps in mParent.
                mData.Parent = Me
                mData.SAFConnect = mSAFConnect

                ' Runs only once mData exists and has its Parent and SAFConnect set.
                Call InitFields()
            End If


		End Set
		
	End Property
	
	Private Property ISAFObject_Parent() As ISAFObject Implements ISAFObject.Parent
		
		Get
			
			ISAFObject_Parent = mParent
			
		End Get
		
		Set(ByVal Value As ISAFObject)
			
			' Kept locally in mParent and not forwarded to mData, whose Parent stays this object.
			mParent = Value
			
		End Set
		
	End Property
	
End Class
