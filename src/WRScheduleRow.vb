' Keeps the rows of a schedule-row table by wrapping an inner ISAFObject taken from the connection
' and passing almost every interface member through to it. It adds the table's own field layout, a
' default SortNo-then-ID ordering, sort numbers for new rows, dotted field assignment and fixed
' answers for several attributes. The SAFConnect property must be set first, because that setter
' creates the inner object and defines its fields. Every delegating member fails until then. Init
' should run before navigation or AddNew so the ordering is in place.
Option Compare Text

Imports System.Runtime.InteropServices
Imports Mellaria.SafParser
Imports Mellaria.SAF.ServFunctions
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib
Imports System

'IMPORTS NET COMPONENTS!


<ProgId("WRScheduleRow_NET.WRScheduleRow"), _
ComDefaultInterface(GetType(ISAFObject)), ClassInterface(ClassInterfaceType.None), ComVisible(True)> _
Public Class WRScheduleRow
  Implements ISAFObject

  ''' <summary>
  ''' Connection set through the SAFConnect property; besides creating the inner object, it supplies
  ''' the parameter sets built by Execute and by the attribute getter.
  ''' </summary>
  Private mSAFConnect As ISAFConnect
  ''' <summary>
  ''' Inner object that holds the records and does the real work; it stays Nothing until SAFConnect
  ''' is assigned.
  ''' </summary>
  Private mData As ISAFObject

  ''' <summary>
  ''' Stored and returned as is; the inner object's own Parent points at this wrapper instead.
  ''' </summary>
  Private mParent As ISAFObject

  ''' <summary>
  ''' Set only when IsValid finds the data invalid, and read back through the objaErrorDescription
  ''' attribute; nothing shown clears it, so it keeps the last failure text.
  ''' </summary>
  Private mErrorDescription As String = ""

  #Region "Implementation of interface ISAFObject"

  ''' <summary>
  ''' The default order applies only when the caller has set none, so rows come back by SortNo with
  ''' ID breaking ties; the closing FirstRec leaves the cursor on the first row.
  ''' </summary>
  Private Function ISAFObject_Init() As Boolean Implements ISAFObject.Init
    If mData.Order = "" Then
      mData.Order = "SortNo, ID"
    End If
    ISAFObject_Init = mData.Init
    mData.LastRec()
    mData.FirstRec()
  End Function

  Private Function ISAFObject_AddNew() As Boolean Implements ISAFObject.AddNew
    With mData
      .LastRec()
      ' Reads the SortNo of the last row before adding, which is the highest only while the order
      ' keeps SortNo first, e.g. last SortNo 7 gives the new row 8.
      Dim pSortNo As Integer = CInt(.Field("SortNo")) + 1
      ' AddNew moves the cursor to the blank new record, so the number has to be read beforehand
      ' and written into the new record afterwards.
      ISAFObject_AddNew = .AddNew
      .Field("SortNo") = pSortNo
    End With
  End Function

  ''' <summary>
  ''' Passes the parameter set to the shared record-moving routine; the attribute getter calls it
  ''' for the move-to-new and move-to-previous attributes.
  ''' </summary>
  Function MoveRow(ByRef pParams As ISAFParams)
    MoveRow = SAFServFunctions.MoveRecord(pParams)
  End Function

  Private Function ISAFObject_Execute(ByVal name As String, Optional ByRef params As ISAFParams = Nothing, Optional ByVal pID As Integer = 0) As Object Implements ISAFObject.Execute
    ' With no parameters given, a new set is built and handed back through the ByRef argument; a
    ' nonzero pID is stored under "ID", while pID 0 adds nothing.
    If params Is Nothing Then
      params = mSAFConnect.Parent.newISAFParams
      If pID <> 0 Then SAFServFunctions.ParamsValue(params, "ID", "1") = pID
    End If
    Dim pMethod As String = name
    Return mData.Execute(name, params)
  End Function

  ''' <summary>
  ''' Clears and rebuilds the field list, so a second run does not duplicate fields; the SAFConnect
  ''' setter calls it once, when the inner object is created.
  ''' </summary>
  Private Sub InitFields()
    With mData.Fields
      .Clear()
      Dim f As ISAFField
      f =  .newField
      With f
        .Name = "ID"
        .FType = SAFDataType.typeInteger
        .Attributes(ISAFFieldAttributeEnum.fldaPrimary) = True
        .Attributes(ISAFFieldAttributeEnum.fldaAutoGenerate) = True
        .IndexType = IndexTypeEnum.idxPrimary
      End With
      .Add(f)

      f =  .newField
      With f
        .Name = "SYS_FLAGS"
        .FType = SAFDataType.typeBinary
        .Attributes(ISAFFieldAttributeEnum.fldaAutoGenerate) = True
      End With
      .Add(f)

      f =  .newField
      With f
        .Name = "SORTNO"
        .FType = SAFDataType.typeInteger
        .Attributes(ISAFFieldAttributeEnum.fldaRequired) = True
      End With
      .Add(f)

      f =  .newField
      With f
        .Name = "IDWRSCHEDULE"
        .FType = SAFDataType.typeInteger
        .IndexType = IndexTypeEnum.idxClustered
        .Attributes(ISAFFieldAttributeEnum.fldaAutoGenerate) = True
        .Attributes(ISAFFieldAttributeEnum.fldaForcePrompt) = True
      End With
      .Add(f)

      f =  .newField
      With f
        .Name = "IDWRSHIFT"
        .FType = SAFDataType.typeInteger
        .Attributes(ISAFFieldAttributeEnum.fldaAutoGenerate) = True
        .Attributes(ISAFFieldAttributeEnum.fldaForcePrompt) = True
        .IndexType = IndexTypeEnum.idxSecondary
      End With
      .Add(f)

      ' Object field resolved through the WRSCHEDULE link: its ID link property takes its value
      ' from IDWRSCHEDULE and fills the placeholder in the "ID=<?>" link query.
      f =  .newField
      With f
        .Name = "WRSCHEDULE"
        .FType = SAFDataType.typeObject
        .LinkObject = "WRSCHEDULE"
        .LinkAttributes = LinkAttributeEnum.lnkFkScalar
        .LinkQuery = "ID=<?>"
        With .LinkProperty
          .Name = "ID"
          .Value = "IDWRSCHEDULE"
        End With
      End With
      .Add(f)

      ' Same link pattern as above, resolving the shift through IDWRSHIFT.
      f =  .newField
      With f
        .Name = "WRSHIFT"
        .FType = SAFDataType.typeObject
        .LinkObject = "WRSHIFT"
        .LinkAttributes = LinkAttributeEnum.lnkFkScalar
        .LinkQuery = "ID=<?>"
        With .LinkProperty
          .Name = "ID"
          .Value = "IDWRSHIFT"
        End With
      End With
      .Add(f)

    End With
    mData.Query = "SELECT * FROM WRSCHEDULEROW"
  End Sub

  Private ReadOnly Property ISAFObject_SAFType() As String Implements ISAFObject.SAFType
    Get
      Return "WRScheduleRow"
    End Get
  End Property

  ''' <summary>
  ''' From here on, most members hand the call straight to the inner object and return its result
  ''' unchanged.
  ''' </summary>
  Private Function ISAFObject_Update() As Boolean Implements ISAFObject.Update
    ISAFObject_Update = mData.Update
  End Function

  Private Function ISAFObject_CancelUpdate() As Boolean Implements ISAFObject.CancelUpdate
    ISAFObject_CancelUpdate = mData.CancelUpdate
  End Function

  Private Function ISAFObject_Delete() As Boolean Implements ISAFObject.Delete
    ISAFObject_Delete = mData.Delete()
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

  Private Function ISAFObject_Find(ByVal vFind As String, Optional ByVal direction As SAFFindDirectionEnum = SAFFindDirectionEnum.findForward) As Boolean Implements ISAFObject.Find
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

  Private Function ISAFObject_GetRows(Optional ByVal rows As Integer = - 1, Optional ByVal start As Object = Nothing, Optional ByVal fields As Object = Nothing, Optional ByVal includeBookmarks As Boolean = True) As Object Implements ISAFObject.GetRows
    Return mData.GetRows(rows, start, fields, includeBookmarks)
  End Function

  Private ReadOnly Property ISAFObject_Fields() As ISAFFields Implements ISAFObject.Fields
    Get
      ISAFObject_Fields = mData.Fields
    End Get
  End Property

  Private Sub ISAFObject_let_Field(ByVal pIndex As String, ByVal pValue As Object) Implements ISAFObject.let_Field
    ISAFObject_Field(pIndex) = pValue
  End Sub

  Private Property ISAFObject_Field(ByVal pIndex As String) As Object Implements ISAFObject.Field
    Get
      Return mData.Field(pIndex)
    End Get
    Set(ByVal pValue As Object)
      ' Object values other than strings go through the property setter so the reference itself is
      ' stored; plain values use let_Field.
      If IsReference(pValue) AndAlso Not TypeOf(pValue) Is String Then
        mData.Field(pIndex) = pValue
      ElseIf InStr(1, pIndex, ".", CompareMethod.Binary) > 0 Then
        mData.let_Attributes(ISAFObjectAttributeEnum.objaParseExpression, True)
        Dim PosPoint As Integer = InStr(1, pIndex, ".", CompareMethod.Binary)
        Dim pField As ISAFObject = mData.Field(Left(pIndex, PosPoint - 1))
        pField.Field(Mid(pIndex, PosPoint + 1)) = pValue
      Else
        mData.let_Field(pIndex, pValue)
      End If
    End Set
  End Property

  Private Property ISAFObject_Order() As String Implements ISAFObject.Order
    Get
      ISAFObject_Order = mData.Order
    End Get
    Set(ByVal pValue As String)
      mData.Order = pValue
    End Set
  End Property

  Private Property ISAFObject_Filter() As String Implements ISAFObject.Filter
    Get
      ISAFObject_Filter = mData.Filter
    End Get
    Set(ByVal pValue As String)
      mData.Filter = pValue
    End Set
  End Property

  Private Property ISAFObject_Query() As String Implements ISAFObject.Query
    Get
      ISAFObject_Query = mData.Query
    End Get
    Set(ByVal pValue As String)
      mData.Query = pValue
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

  Private ReadOnly Property ISAFObject_IsValid() As Boolean Implements ISAFObject.IsValid
    Get
      ' When invalid, the inner object's error text is copied for later retrieval; when valid,
      ' both branches return True.
      Dim pIsValid As Boolean = mData.IsValid
      If Not pIsValid Then
        mErrorDescription = mData.Attributes(ISAFObjectAttributeEnum.objaErrorDescription)
        Return False
      Else
        If mData.EOF Then
          Return True
        Else
          Return pIsValid
        End If
      End If
    End Get
  End Property

  Private Property ISAFObject_Bookmark() As Object Implements ISAFObject.Bookmark
    Get
      Return mData.Bookmark
    End Get
    Set(ByVal pValue As Object)
      mData.Bookmark = pValue
    End Set
  End Property

  Private Sub ISAFObject_let_Attributes(ByVal pIndex As ISAFObjectAttributeEnum, ByVal pValue As Object) Implements ISAFObject.let_Attributes
    ISAFObject_Attributes(pIndex) = pValue
  End Sub

  Private Property ISAFObject_Attributes(ByVal index As ISAFObjectAttributeEnum) As Object Implements ISAFObject.Attributes
    Get
      Select Case index
        ' Describes the indexes declared in InitFields: clustered on IDWRSchedule, primary on ID,
        ' and a named secondary index whose first field is IDWRSHIFT.
        Case ISAFObjectAttributeEnum.objaMasterDetailsDef
          Dim pParams As ISAFParams = mSAFConnect.Parent.newISAFParams
          SAFServFunctions.ParamsValue(pParams, "Clustered") = "IDWRSchedule"
          SAFServFunctions.ParamsValue(pParams, "Primary") = "ID"
          SAFServFunctions.ParamsValue(pParams, "I_WRScheduleRow_IDWRSHIFT", "Field_1") = "IDWRSHIFT"
          Return pParams

        Case ISAFObjectAttributeEnum.objaErrorDescription
          Return mErrorDescription
        Case ISAFObjectAttributeEnum.objaSendReceiveOK
          Return False
        Case ISAFObjectAttributeEnum.objaAutoLoadData
          Return False
        ' Reading either attribute carries out a move: the inner object and the requested
        ' attribute, as the direction, go to MoveRow, and its result is returned.
        Case ISAFObjectAttributeEnum.objaMoveToNew, ISAFObjectAttributeEnum.objaMoveToPrev
          Dim pParams As ISAFParams = mSAFConnect.Parent.newISAFParams
          SAFServFunctions.ParamsValue(pParams, "OB") = mData
          SAFServFunctions.ParamsValue(pParams, "Direction") = index
          Return MoveRow(pParams)
        Case ISAFObjectAttributeEnum.objaCanRecalc 'constante recalculator.
          Return True
        ' Any attribute not handled here is answered by the inner object.
        Case Else
          Return mData.Attributes(index)
      End Select
    End Get
    Set(ByVal pValue As Object)
      ' Same reference-versus-value split as the field setter.
      If IsReference(pValue) AndAlso Not TypeOf(pValue) Is String Then
        mData.Attributes(index) = pValue
      Else
        mData.let_Attributes(index, pValue)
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
    Set(ByVal pValue As ISAFConnect)
      ' The inner object is created only on the first assignment, gets this wrapper as its parent
      ' and shares the connection; later assignments change only mSAFConnect.
      mSAFConnect = pValue
      If mData Is Nothing Then
        mData = mSAFConnect.GetISAFObjectImpl()
        mData.Parent = Me
        mData.SAFConnect = mSAFConnect
        InitFields()
      End If
    End Set
  End Property

  ''' <summary>
  ''' Parent is kept separately from the inner object's parent link.
  ''' </summary>
  Private Property ISAFObject_Parent() As ISAFObject Implements ISAFObject.Parent
    Get
      Return mParent
    End Get
    Set(ByVal pValue As ISAFObject)
      mParent = pValue
    End Set
  End Property

  #End Region 'Implementation of interface ISAFObject

End Class
