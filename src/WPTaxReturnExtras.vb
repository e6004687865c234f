' Wraps a generic SAF data object so that it serves the single table WPTAXRETURNEXTRAS through the
' COM-visible ISAFObject interface. Assigning SAFConnect creates the inner object once, makes this
' class its parent, and defines the field list and base query. Nearly every other member then
' forwards straight to that inner object. The class adds its own behaviour in three places: an
' AfterUpdate command reached through Execute that recalculates reference fields for one ID, a
' field setter that follows a dotted path into a linked object, and an attribute getter that
' answers several attributes itself. SAFConnect must be set before any other member is used,
' because until then the inner object is Nothing.
Option Compare Text
Option Explicit On

Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib
Imports System.Runtime.InteropServices
Imports Mellaria.SAF.ServFunctions
''' <summary>
''' With ClassInterfaceType.None, COM generates no class interface, so COM clients reach this class
''' only through ISAFObject, its default interface. They create it by the ProgId given here.
''' </summary>
<ComVisible(True)>
<ProgId("WPTaxReturnExtras_NET.WPTaxReturnExtras")>
<ClassInterface(ClassInterfaceType.None)>
<ComDefaultInterface(GetType(ISAFObject))>
Public Class WPTaxReturnExtras
  Implements ISAFObject

  ''' <summary>
  ''' Holds the connection assigned through SAFConnect. Besides giving the inner object, it supplies
  ''' the parameter factory (Parent.newISAFParams) used by Execute and the CLUSTERED attribute. It
  ''' is replaced on every assignment of SAFConnect.
  ''' </summary>
  Private mSAFConnect As ISAFConnect
  ''' <summary>
  ''' Holds the inner object that does the real work. It is Nothing until SAFConnect is first set,
  ''' and it is created only once. Every forwarding member dereferences it without a check, so a
  ''' call made before SAFConnect fails on a null reference.
  ''' </summary>
  Private mData As ISAFObject
  ''' <summary>
  ''' Holds the parent object given by the caller, which this class only stores and returns. The
  ''' inner object does not receive this value; its Parent is set to this wrapper instead.
  ''' </summary>
  Private mParent As ISAFObject
  ''' <summary>
  ''' The ErrorDescription attribute returns this value rather than asking the inner object. It
  ''' starts as an empty string.
  ''' </summary>
  Private mErrorDescription As String = ""

  ''' <summary>
  ''' Always reports valid, without looking at the inner object or the connection.
  ''' </summary>
  ReadOnly Property IsValid As Boolean Implements ISAFObject.IsValid
    Get
      Return True
    End Get
  End Property

  ''' <summary>
  ''' Recalculates the reference fields of one record after it has been saved and always returns
  ''' Nothing. It is reached through Execute("AfterUpdate"), and it needs mSAFConnect to be set. The
  ''' ID is read from the parameter set, so a caller passing its own params must put the ID there.
  ''' </summary>
  Function AfterUpdate(ByRef pParams As ISAFParams) As Object
    AfterUpdate = Nothing

    ' The recalculation runs only when the parameter set holds at least one ID value. An empty
    ' parameter set, such as one Execute created without a pID, makes the call do nothing.
    If (SAFServFunctions.ParamsCount(pParams, "ID") >= 1) Then
      ' Builds a filter from the first ID value and the type name. For example, ID 42 gives the
      ' filter "ID=42" for type "WPTaxReturnExtras".
      SAFServFunctions.CalculateRefFields(mSAFConnect, Me.SAFType, "ID=" & CStr(SAFServFunctions.ParamsValue(pParams, "ID", "1")))
    End If
  End Function

  ''' <summary>
  ''' Handles the interface's named commands. It is private, so it can be called only through
  ''' ISAFObject. AfterUpdate is handled here, and every other name goes to the inner object.
  ''' Because params is ByRef, a parameter set created here is written back to the caller's
  ''' variable.
  ''' </summary>
  Private Function Execute(ByVal name As String, Optional ByRef params As ISAFParams = Nothing, Optional ByVal pID As Integer = 0) As Object Implements ISAFObject.Execute
    ' Makes sure a parameter set always exists before dispatch, so the handlers never receive
    ' Nothing.
    If params Is Nothing Then
      params = mSAFConnect.Parent.newISAFParams()
      ' pID is used only when no params were supplied. With params present, pID is ignored and the
      ' ID must already be inside params. For example, Execute("AfterUpdate", Nothing, 7) stores
      ' ID 7, while a pID of 0 leaves the new set without an ID.
      If pID <> 0 Then
        SAFServFunctions.ParamsValue(params, "ID", "1") = pID
      End If
    End If
    ' Option Compare Text makes this Select Case compare without regard to case, so "afterupdate"
    ' and "AFTERUPDATE" also reach the AfterUpdate branch.
    Select Case name
      Case "AfterUpdate"
        Return AfterUpdate(params)
      Case Else
        ' The inner object receives 0 as its ID argument because any ID given through pID has
        ' already been moved into params above.
        Execute = mData.Execute(name, params, 0)
    End Select
  End Function

  ''' <summary>
  ''' Defines the complete record layout of the inner object and then its base query. It is called
  ''' once, from the SAFConnect setter, right after the inner object is created and linked to this
  ''' wrapper. Field names must match the columns returned by the query set at the end, since the
  ''' field list and the query are set up together here.
  ''' </summary>
  Private Sub InitFields()
    Dim mFields As ISAFFields = mData.Fields
    ' The list is emptied first, so the layout below is the whole structure and no field the inner
    ' object may have started with remains.
    mFields.Clear()
    Dim pFld As ISAFField
    With mFields
      ' ID is the record key. It is a long, cannot be null, and has a unique index. The CLUSTERED
      ' attribute and the AfterUpdate filter both rely on this name.
      pFld = .newField
      With pFld
        .Name = "ID"
        .FType = SAFDataType.dtLong
        .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeKeyField) = True
        .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeNOTNULL) = True
        .IndexType = IndexTypeEnum.SAFIndexTypeUnique
      End With
      .Add(pFld)
      ' SYS_FLAGS is the only field apart from ID that is declared NOT NULL. Every field after it
      ' is marked CheckNULL instead.
      pFld = .newField
      With pFld
        .Name = "SYS_FLAGS"
        .FType = SAFDataType.dtInteger
        .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeNOTNULL) = True
      End With
      .Add(pFld)
      ' Each numbered currency field here, from L4R1 to L8R2, has a matching field with the same
      ' name plus REF. The pairs are not adjacent because fields are added in text order, so
      ' L4R1REF comes after L4R16.
      pFld = .newField
      With pFld
        .Name = "L4R1"
        .FType = SAFDataType.dtCurrency
        .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeCheckNULL) = True
      End With
      .Add(pFld)
      pFld = .newField
      With pFld
        .Name = "L4R10"
        .FType = SAFDataType.dtCurrency
        .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeCheckNULL) = True
      End With
      .Add(pFld)
      pFld = .newField
      With pFld
        .Name = "L4R10REF"
        .FType = SAFDataType.dtCurrency
        .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeCheckNULL) = True
      End With
      .Add(pFld)
      pFld = .newField
      With pFld
        .Name = "L4R11"
        .FType = SAFDataType.dtCurrency
        .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeCheckNULL) = True
      End With
      .Add(pFld)
      pFld = .newField
      With pFld
        .Name = "L4R11REF"
        .FType = SAFDataType.dtCurrency
        .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeCheckNULL) = True
      End With
      .Add(pFld)
      pFld = .newField
      With pFld
        .Name = "L4R12"
        .FType = SAFDataType.dtCurrency
        .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeCheckNULL) = True
      End With
      .Add(pFld)
      ' The NAME fields are the only string fields. They hold up to 127 characters and carry the
      ' TRIM attribute as well as CheckNULL.
      pFld = .newField
      With pFld
        .Name = "L4R12NAME"
        .FType = SAFDataType.dtString
        .Size = 127
        .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeTRIM) = True
        .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeCheckNULL) = True
      End With
      .Add(pFld)
      pFld = .newField
      With pFld
        .Name = "L4R12REF"
        .FType = SAFDataType.dtCurrency
        .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeCheckNULL) = True
      End With
      .Add(pFld)
      pFld = .newField
      With pFld
        .Name = "L4R13"
        .FType = SAFDataType.dtCurrency
        .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeCheckNULL) = True
      End With
      .Add(pFld)
      pFld = .newField
      With pFld
        .Name = "L4R13NAME"
        .FType = SAFDataType.dtString
        .Size = 127
        .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeTRIM) = True
        .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeCheckNULL) = True
      End With
      .Add(pFld)
      pFld = .newField
      With pFld
        .Name = "L4R13REF"
        .FType = SAFDataType.dtCurrency
        .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeCheckNULL) = True
      End With
      .Add(pFld)
      pFld = .newField
      With pFld
        .Name = "L4R14"
        .FType = SAFDataType.dtCurrency
        .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeCheckNULL) = True
      End With
      .Add(pFld)
      pFld = .newField
      With pFld
        .Name = "L4R14NAME"
        .FType = SAFDataType.dtString
        .Size = 127
        .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeTRIM) = True
        .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeCheckNULL) = True
      End With
      .Add(pFld)
      pFld = .newField
      With pFld
        .Name = "L4R14REF"
        .FType = SAFDataType.dtCurrency
        .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeCheckNULL) = True
      End With
      .Add(pFld)
      pFld = .newField
      With pFld
        .Name = "L4R15"
        .FType = SAFDataType.dtCurrency
        .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeCheckNULL) = True
      End With
      .Add(pFld)
      pFld = .newField
      With pFld
        .Name = "L4R15NAME"
        .FType = SAFDataType.dtString
        .Size = 127
        .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeTRIM) = True
        .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeCheckNULL) = True
      End With
      .Add(pFld)
      pFld = .newField
      With pFld
        .Name = "L4R15REF"
        .FType = SAFDataType.dtCurrency
        .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeCheckNULL) = True
      End With
      .Add(pFld)
      pFld = .newField
      With pFld
        .Name = "L4R16"
        .FType = SAFDataType.dtCurrency
        .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeCheckNULL) = True
      End With
      .Add(pFld)
      pFld = .newField
      With pFld
        .Name = "L4R16NAME"
        .FType = SAFDataType.dtString
        .Size = 127
        .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeTRIM) = True
        .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeCheckNULL) = True
      End With
      .Add(pFld)
      pFld = .newField
      With pFld
        .Name = "L4R16REF"
        .FType = SAFDataType.dtCurrency
        .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeCheckNULL) = True
      End With
      .Add(pFld)
      pFld = .newField
      With pFld
        .Name = "L4R1REF"
        .FType = SAFDataType.dtCurrency
        .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeCheckNULL) = True
      End With
      .Add(pFld)
      pFld = .newField
      With pFld
        .Name = "L4R2"
        .FType = SAFDataType.dtCurrency
        .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeCheckNULL) = True
      End With
      .Add(pFld)
      pFld = .newField
      With pFld
        .Name = "L4R2REF"
        .FType = SAFDataType.dtCurrency
        .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeCheckNULL) = True
      End With
      .Add(pFld)
      pFld = .newField
      With pFld
        .Name = "L4R3"
        .FType = SAFDataType.dtCurrency
        .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeCheckNULL) = True
      End With
      .Add(pFld)
      pFld = .newField
      With pFld
        .Name = "L4R3REF"
        .FType = SAFDataType.dtCurrency
        .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeCheckNULL) = True
      End With
      .Add(pFld)
      pFld = .newField
      With pFld
        .Name = "L4R4"
        .FType = SAFDataType.dtCurrency
        .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeCheckNULL) = True
      End With
      .Add(pFld)
      pFld = .newField
      With pFld
        .Name = "L4R4REF"
        .FType = SAFDataType.dtCurrency
        .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeCheckNULL) = True
      End With
      .Add(pFld)
      pFld = .newField
      With pFld
        .Name = "L4R5"
        .FType = SAFDataType.dtCurrency
        .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeCheckNULL) = True
      End With
      .Add(pFld)
      pFld = .newField
      With pFld
        .Name = "L4R5REF"
        .FType = SAFDataType.dtCurrency
        .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeCheckNULL) = True
      End With
      .Add(pFld)
      pFld = .newField
      With pFld
        .Name = "L4R6_1"
        .FType = SAFDataType.dtCurrency
        .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeCheckNULL) = True
      End With
      .Add(pFld)
      pFld = .newField
      With pFld
        .Name = "L4R6_1REF"
        .FType = SAFDataType.dtCurrency
        .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeCheckNULL) = True
      End With
      .Add(pFld)
      pFld = .newField
      With pFld
        .Name = "L4R6_2"
        .FType = SAFDataType.dtCurrency
        .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeCheckNULL) = True
      End With
      .Add(pFld)
      pFld = .newField
      With pFld
        .Name = "L4R6_2REF"
        .FType = SAFDataType.dtCurrency
        .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeCheckNULL) = True
      End With
      .Add(pFld)
      pFld = .newField
      With pFld
        .Name = "L4R7_1"
        .FType = SAFDataType.dtCurrency
        .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeCheckNULL) = True
      End With
      .Add(pFld)
      pFld = .newField
      With pFld
        .Name = "L4R7_1REF"
        .FType = SAFDataType.dtCurrency
        .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeCheckNULL) = True
      End With
      .Add(pFld)
      pFld = .newField
      With pFld
        .Name = "L4R7_2"
        .FType = SAFDataType.dtCurrency
        .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeCheckNULL) = True
      End With
      .Add(pFld)
      pFld = .newField
      With pFld
        .Name = "L4R7_2REF"
        .FType = SAFDataType.dtCurrency
        .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeCheckNULL) = True
      End With
      .Add(pFld)
      pFld = .newField
      With pFld
        .Name = "L4R8_1"
        .FType = SAFDataType.dtCurrency
        .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeCheckNULL) = True
      End With
      .Add(pFld)
      pFld = .newField
      With pFld
        .Name = "L4R8_1REF"
        .FType = SAFDataType.dtCurrency
        .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeCheckNULL) = True
      End With
      .Add(pFld)
      pFld = .newField
      With pFld
        .Name = "L4R8_2"
        .FType = SAFDataType.dtCurrency
        .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeCheckNULL) = True
      End With
      .Add(pFld)
      pFld = .newField
      With pFld
        .Name = "L4R8_2REF"
        .FType = SAFDataType.dtCurrency
        .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeCheckNULL) = True
      End With
      .Add(pFld)
      pFld = .newField
      With pFld
        .Name = "L4R9"
        .FType = SAFDataType.dtCurrency
        .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeCheckNULL) = True
      End With
      .Add(pFld)
      pFld = .newField
      With pFld
        .Name = "L4R9REF"
        .FType = SAFDataType.dtCurrency
        .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeCheckNULL) = True
      End With
      .Add(pFld)
      pFld = .newField
      With pFld
        .Name = "L5R1"
        .FType = SAFDataType.dtCurrency
        .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeCheckNULL) = True
      End With
      .Add(pFld)
      pFld = .newField
      With pFld
        .Name = "L5R13"
        .FType = SAFDataType.dtCurrency
        .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeCheckNULL) = True
      End With
      .Add(pFld)
      pFld = .newField
      With pFld
        .Name = "L5R13REF"
        .FType = SAFDataType.dtCurrency
        .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeCheckNULL) = True
      End With
      .Add(pFld)
      pFld = .newField
      With pFld
        .Name = "L5R1REF"
        .FType = SAFDataType.dtCurrency
        .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeCheckNULL) = True
      End With
      .Add(pFld)
      pFld = .newField
      With pFld
        .Name = "L5R23"
        .FType = SAFDataType.dtCurrency
        .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeCheckNULL) = True
      End With
      .Add(pFld)
      pFld = .newField
      With pFld
        .Name = "L5R23REF"
        .FType = SAFDataType.dtCurrency
        .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeCheckNULL) = True
      End With
      .Add(pFld)
      pFld = .newField
      With pFld
        .Name = "L5R3"
        .FType = SAFDataType.dtCurrency
        .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeCheckNULL) = True
      End With
      .Add(pFld)
      pFld = .newField
      With pFld
        .Name = "L5R3REF"
        .FType = SAFDataType.dtCurrency
        .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeCheckNULL) = True
      End With
      .Add(pFld)
      pFld = .newField
      With pFld
        .Name = "L5R6"
        .FType = SAFDataType.dtCurrency
        .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeCheckNULL) = True
      End With
      .Add(pFld)
      pFld = .newField
      With pFld
        .Name = "L5R6REF"
        .FType = SAFDataType.dtCurrency
        .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeCheckNULL) = True
      End With
      .Add(pFld)
      pFld = .newField
      With pFld
        .Name = "L6R1_1"
        .FType = SAFDataType.dtCurrency
        .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeCheckNULL) = True
      End With
      .Add(pFld)
      pFld = .newField
      With pFld
        .Name = "L6R1_1REF"
        .FType = SAFDataType.dtCurrency
        .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeCheckNULL) = True
      End With
      .Add(pFld)
      pFld = .newField
      With pFld
        .Name = "L6R1_2"
        .FType = SAFDataType.dtCurrency
        .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeCheckNULL) = True
      End With
      .Add(pFld)
      pFld = .newField
      With pFld
        .Name = "L6R1_2REF"
        .FType = SAFDataType.dtCurrency
        .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeCheckNULL) = True
      End With
      .Add(pFld)
      pFld = .newField
      With pFld
        .Name = "L6R1_3"
        .FType = SAFDataType.dtCurrency
        .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeCheckNULL) = True
      End With
      .Add(pFld)
      pFld = .newField
      With pFld
        .Name = "L6R1_3REF"
        .FType = SAFDataType.dtCurrency
        .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeCheckNULL) = True
      End With
      .Add(pFld)
      pFld = .newField
      With pFld
        .Name = "L6R1_6"
        .FType = SAFDataType.dtCurrency
        .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeCheckNULL) = True
      End With
      .Add(pFld)
      pFld = .newField
      With pFld
        .Name = "L6R1_6REF"
        .FType = SAFDataType.dtCurrency
        .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeCheckNULL) = True
      End With
      .Add(pFld)
      pFld = .newField
      With pFld
        .Name = "L6R10_1"
        .FType = SAFDataType.dtCurrency
        .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeCheckNULL) = True
      End With
      .Add(pFld)
      pFld = .newField
      With pFld
        .Name = "L6R10_1REF"
        .FType = SAFDataType.dtCurrency
        .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeCheckNULL) = True
      End With
      .Add(pFld)
      pFld = .newField
      With pFld
        .Name = "L6R10_2"
        .FType = SAFDataType.dtCurrency
        .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeCheckNULL) = True
      End With
      .Add(pFld)
      pFld = .newField
      With pFld
        .Name = "L6R10_2REF"
        .FType = SAFDataType.dtCurrency
        .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeCheckNULL) = True
      End With
      .Add(pFld)
      pFld = .newField
      With pFld
        .Name = "L6R10_4"
        .FType = SAFDataType.dtCurrency
        .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeCheckNULL) = True
      End With
      .Add(pFld)
      pFld = .newField
      With pFld
        .Name = "L6R10_4REF"
        .FType = SAFDataType.dtCurrency
        .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeCheckNULL) = True
      End With
      .Add(pFld)
      pFld = .newField
      With pFld
        .Name = "L6R10_5"
        .FType = SAFDataType.dtCurrency
        .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeCheckNULL) = True
      End With
      .Add(pFld)
      pFld = .newField
      With pFld
        .Name = "L6R10_5REF"
        .FType = SAFDataType.dtCurrency
        .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeCheckNULL) = True
      End With
      .Add(pFld)
      pFld = .newField
      With pFld
        .Name = "L6R11"
        .FType = SAFDataType.dtCurrency
        .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeCheckNULL) = True
      End With
      .Add(pFld)
      pFld = .newField
      With pFld
        .Name = "L6R11REF"
        .FType = SAFDataType.dtCurrency
        .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeCheckNULL) = True
      End With
      .Add(pFld)
      pFld = .newField
      With pFld
        .Name = "L6R12"
        .FType = SAFDataType.dtCurrency
        .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeCheckNULL) = True
      End With
      .Add(pFld)
      pFld = .newField
      With pFld
        .Name = "L6R12REF"
        .FType = SAFDataType.dtCurrency
        .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeCheckNULL) = True
      End With
      .Add(pFld)
      pFld = .newField
      With pFld
        .Name = "L6R13"
        .FType = SAFDataType.dtCurrency
        .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeCheckNULL) = True
      End With
      .Add(pFld)
      pFld = .newField
      With pFld
        .Name = "L6R13REF"
        .FType = SAFDataType.dtCurrency
        .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeCheckNULL) = True
      End With
      .Add(pFld)
      pFld = .newField
      With pFld
        .Name = "L6R14"
        .FType = SAFDataType.dtCurrency
        .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeCheckNULL) = True
      End With
      .Add(pFld)
      pFld = .newField
      With pFld
        .Name = "L6R14REF"
        .FType = SAFDataType.dtCurrency
        .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeCheckNULL) = True
      End With
      .Add(pFld)
      pFld = .newField
      With pFld
        .Name = "L6R15"
        .FType = SAFDataType.dtCurrency
        .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeCheckNULL) = True
      End With
      .Add(pFld)
      pFld = .newField
      With pFld
        .Name = "L6R15REF"
        .FType = SAFDataType.dtCurrency
        .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeCheckNULL) = True
      End With
      .Add(pFld)
      pFld = .newField
      With pFld
        .Name = "L6R16"
        .FType = SAFDataType.dtCurrency
        .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeCheckNULL) = True
      End With
      .Add(pFld)
      pFld = .newField
      With pFld
        .Name = "L6R16REF"
        .FType = SAFDataType.dtCurrency
        .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeCheckNULL) = True
      End With
      .Add(pFld)
      pFld = .newField
      With pFld
        .Name = "L6R17"
        .FType = SAFDataType.dtCurrency
        .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeCheckNULL) = True
      End With
      .Add(pFld)
      pFld = .newField
      With pFld
        .Name = "L6R17REF"
        .FType = SAFDataType.dtCurrency
        .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeCheckNULL) = True
      End With
      .Add(pFld)
      pFld = .newField
      With pFld
        .Name = "L6R18"
        .FType = SAFDataType.dtCurrency
        .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeCheckNULL) = True
      End With
      .Add(pFld)
      pFld = .newField
      With pFld
        .Name = "L6R18REF"
        .FType = SAFDataType.dtCurrency
        .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeCheckNULL) = True
      End With
      .Add(pFld)
      pFld = .newField
      With pFld
        .Name = "L6R19_1"
        .FType = SAFDataType.dtCurrency
        .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeCheckNULL) = True
      End With
      .Add(pFld)
      pFld = .newField
      With pFld
        .Name = "L6R19_1REF"
        .FType = SAFDataType.dtCurrency
        .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeCheckNULL) = True
      End With
      .Add(pFld)
      pFld = .newField
      With pFld
        .Name = "L6R19_2"
        .FType = SAFDataType.dtCurrency
        .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeCheckNULL) = True
      End With
      .Add(pFld)
      pFld = .newField
      With pFld
        .Name = "L6R19_2REF"
        .FType = SAFDataType.dtCurrency
        .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeCheckNULL) = True
      End With
      .Add(pFld)
      pFld = .newField
      With pFld
        .Name = "L6R19_6"
        .FType = SAFDataType.dtCurrency
        .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeCheckNULL) = True
      End With
      .Add(pFld)
      pFld = .newField
      With pFld
        .Name = "L6R19_6REF"
        .FType = SAFDataType.dtCurrency
        .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeCheckNULL) = True
      End With
      .Add(pFld)
      pFld = .newField
      With pFld
        .Name = "L6R2_1"
        .FType = SAFDataType.dtCurrency
        .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeCheckNULL) = True
      End With
      .Add(pFld)
      pFld = .newField
      With pFld
        .Name = "L6R2_1REF"
        .FType = SAFDataType.dtCurrency
        .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeCheckNULL) = True
      End With
      .Add(pFld)
      pFld = .newField
      With pFld
        .Name = "L6R2_2"
        .FType = SAFDataType.dtCurrency
        .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeCheckNULL) = True
      End With
      .Add(pFld)
      pFld = .newField
      With pFld
        .Name = "L6R2_2REF"
        .FType = SAFDataType.dtCurrency
        .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeCheckNULL) = True
      End With
      .Add(pFld)
      pFld = .newField
      With pFld
        .Name = "L6R2_5"
        .FType = SAFDataType.dtCurrency
        .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeCheckNULL) = True
      End With
      .Add(pFld)
      pFld = .newField
      With pFld
        .Name = "L6R2_5REF"
        .FType = SAFDataType.dtCurrency
        .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeCheckNULL) = True
      End With
      .Add(pFld)
      pFld = .newField
      With pFld
        .Name = "L6R20"
        .FType = SAFDataType.dtCurrency
        .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeCheckNULL) = True
      End With
      .Add(pFld)
      pFld = .newField
      With pFld
        .Name = "L6R20REF"
        .FType = SAFDataType.dtCurrency
        .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeCheckNULL) = True
      End With
      .Add(pFld)
      pFld = .newField
      With pFld
        .Name = "L6R21"
        .FType = SAFDataType.dtCurrency
        .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeCheckNULL) = True
      End With
      .Add(pFld)
      pFld = .newField
      With pFld
        .Name = "L6R21REF"
        .FType = SAFDataType.dtCurrency
        .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeCheckNULL) = True
      End With
      .Add(pFld)
      pFld = .newField
      With pFld
        .Name = "L6R22"
        .FType = SAFDataType.dtCurrency
        .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeCheckNULL) = True
      End With
      .Add(pFld)
      pFld = .newField
      With pFld
        .Name = "L6R22REF"
        .FType = SAFDataType.dtCurrency
        .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeCheckNULL) = True
      End With
      .Add(pFld)
      pFld = .newField
      With pFld
        .Name = "L6R23"
        .FType = SAFDataType.dtCurrency
        .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeCheckNULL) = True
      End With
      .Add(pFld)
      pFld = .newField
      With pFld
        .Name = "L6R23REF"
        .FType = SAFDataType.dtCurrency
        .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeCheckNULL) = True
      End With
      .Add(pFld)
      pFld = .newField
      With pFld
        .Name = "L6R24"
        .FType = SAFDataType.dtCurrency
        .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeCheckNULL) = True
      End With
      .Add(pFld)
      pFld = .newField
      With pFld
        .Name = "L6R24REF"
        .FType = SAFDataType.dtCurrency
        .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeCheckNULL) = True
      End With
      .Add(pFld)
      pFld = .newField
      With pFld
        .Name = "L6R25"
        .FType = SAFDataType.dtCurrency
        .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeCheckNULL) = True
      End With
      .Add(pFld)
      pFld = .newField
      With pFld
        .Name = "L6R25REF"
        .FType = SAFDataType.dtCurrency
        .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeCheckNULL) = True
      End With
      .Add(pFld)
      pFld = .newField
      With pFld
        .Name = "L6R3_1"
        .FType = SAFDataType.dtCurrency
        .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeCheckNULL) = True
      End With
      .Add(pFld)
      pFld = .newField
      With pFld
        .Name = "L6R3_1REF"
        .FType = SAFDataType.dtCurrency
        .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeCheckNULL) = True
      End With
      .Add(pFld)
      pFld = .newField
      With pFld
        .Name = "L6R3_2"
        .FType = SAFDataType.dtCurrency
        .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeCheckNULL) = True
      End With
      .Add(pFld)
      pFld = .newField
      With pFld
        .Name = "L6R3_2REF"
        .FType = SAFDataType.dtCurrency
        .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeCheckNULL) = True
      End With
      .Add(pFld)
      pFld = .newField
      With pFld
        .Name = "L6R3_5"
        .FType = SAFDataType.dtCurrency
        .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeCheckNULL) = True
      End With
      .Add(pFld)
      pFld = .newField
      With pFld
        .Name = "L6R3_5REF"
        .FType = SAFDataType.dtCurrency
        .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeCheckNULL) = True
      End With
      .Add(pFld)
      pFld = .newField
      With pFld
        .Name = "L6R6"
        .FType = SAFDataType.dtCurrency
        .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeCheckNULL) = True
      End With
      .Add(pFld)
      pFld = .newField
      With pFld
        .Name = "L6R6REF"
        .FType = SAFDataType.dtCurrency
        .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeCheckNULL) = True
      End With
      .Add(pFld)
      pFld = .newField
      With pFld
        .Name = "L7R1"
        .FType = SAFDataType.dtCurrency
        .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeCheckNULL) = True
      End With
      .Add(pFld)
      pFld = .newField
      With pFld
        .Name = "L7R12"
        .FType = SAFDataType.dtCurrency
        .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeCheckNULL) = True
      End With
      .Add(pFld)
      pFld = .newField
      With pFld
        .Name = "L7R12REF"
        .FType = SAFDataType.dtCurrency
        .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeCheckNULL) = True
      End With
      .Add(pFld)
      pFld = .newField
      With pFld
        .Name = "L7R13"
        .FType = SAFDataType.dtCurrency
        .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeCheckNULL) = True
      End With
      .Add(pFld)
      pFld = .newField
      With pFld
        .Name = "L7R13REF"
        .FType = SAFDataType.dtCurrency
        .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeCheckNULL) = True
      End With
      .Add(pFld)
      pFld = .newField
      With pFld
        .Name = "L7R1REF"
        .FType = SAFDataType.dtCurrency
        .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeCheckNULL) = True
      End With
      .Add(pFld)
      pFld = .newField
      With pFld
        .Name = "L7R4"
        .FType = SAFDataType.dtCurrency
        .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeCheckNULL) = True
      End With
      .Add(pFld)
      pFld = .newField
      With pFld
        .Name = "L7R4REF"
        .FType = SAFDataType.dtCurrency
        .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeCheckNULL) = True
      End With
      .Add(pFld)
      pFld = .newField
      With pFld
        .Name = "L7R7"
        .FType = SAFDataType.dtCurrency
        .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeCheckNULL) = True
      End With
      .Add(pFld)
      pFld = .newField
      With pFld
        .Name = "L7R7REF"
        .FType = SAFDataType.dtCurrency
        .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeCheckNULL) = True
      End With
      .Add(pFld)
      pFld = .newField
      With pFld
        .Name = "L8R2"
        .FType = SAFDataType.dtCurrency
        .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeCheckNULL) = True
      End With
      .Add(pFld)
      pFld = .newField
      With pFld
        .Name = "L8R2REF"
        .FType = SAFDataType.dtCurrency
        .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeCheckNULL) = True
      End With
      .Add(pFld)
      pFld = .newField
      ' MONTHNUM and YEARNUM are plain integers with CheckNULL and no index.
      With pFld
        .Name = "MONTHNUM"
        .FType = SAFDataType.dtInteger
        .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeCheckNULL) = True
      End With
      .Add(pFld)
      pFld = .newField
      ' V_A, V_B and V_C are the only boolean fields in the layout.
      With pFld
        .Name = "V_A"
        .FType = SAFDataType.dtBoolean
        .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeCheckNULL) = True
      End With
      .Add(pFld)
      pFld = .newField
      With pFld
        .Name = "V_B"
        .FType = SAFDataType.dtBoolean
        .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeCheckNULL) = True
      End With
      .Add(pFld)
      pFld = .newField
      With pFld
        .Name = "V_C"
        .FType = SAFDataType.dtBoolean
        .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeCheckNULL) = True
      End With
      .Add(pFld)
      pFld = .newField
      With pFld
        .Name = "YEARNUM"
        .FType = SAFDataType.dtInteger
        .Attributes(ISAFFieldAttributeEnum.SAFFieldAttributeCheckNULL) = True
      End With
      .Add(pFld)
    End With
    ' The base query is set only after the field list is complete. A caller can later replace it
    ' through the Query property.
    mData.Query = "SELECT * FROM WPTAXRETURNEXTRAS"
  End Sub

  ''' <summary>
  ''' This type name is also used by AfterUpdate when it asks for the reference-field recalculation.
  ''' </summary>
  ReadOnly Property SAFType As String Implements ISAFObject.SAFType
    Get
      Return "WPTaxReturnExtras"
    End Get
  End Property

  ''' <summary>
  ''' Initialisation belongs entirely to the inner object, whose fields and query InitFields has
  ''' already set.
  ''' </summary>
  Function Init() As Boolean Implements ISAFObject.Init
    Return mData.Init
  End Function

  ''' <summary>
  ''' Adds a record through the inner object. The local variable adds no behaviour; the result is
  ''' returned unchanged.
  ''' </summary>
  Function AddNew() As Boolean Implements ISAFObject.AddNew
    Dim res As Boolean
    res = mData.AddNew
    Return res
  End Function

  ''' <summary>
  ''' Saving is left to the inner object. The reference-field recalculation is not triggered here;
  ''' it runs only when a caller sends the AfterUpdate command through Execute.
  ''' </summary>
  Function Update() As Boolean Implements ISAFObject.Update
    Dim res As Boolean
    res = mData.Update
    Return res
  End Function

  Function CancelUpdate() As Boolean Implements ISAFObject.CancelUpdate
    Return mData.CancelUpdate
  End Function

  Function Delete() As Boolean Implements ISAFObject.Delete
    Return mData.Delete
  End Function

  ''' <summary>
  ''' Passes the offset and the optional starting position to the inner object unchanged.
  ''' </summary>
  Function Move(off As Integer, Optional start As Object = Nothing) As Boolean Implements ISAFObject.Move
    Return mData.Move(off, start)
  End Function

  Function FirstRec() As Boolean Implements ISAFObject.FirstRec
    Return mData.FirstRec
  End Function

  Function LastRec() As Boolean Implements ISAFObject.LastRec
    Return mData.LastRec
  End Function

  Function PrevRec() As Boolean Implements ISAFObject.PrevRec
    Return mData.PrevRec
  End Function

  Function NextRec() As Boolean Implements ISAFObject.NextRec
    Return mData.NextRec
  End Function

  ReadOnly Property Count() As Integer Implements ISAFObject.Count
    Get
      Return mData.Count
    End Get
  End Property

  ''' <summary>
  ''' All three flags keep their defaults and reach the inner object as given.
  ''' </summary>
  Function Requery(Optional memberQuery As Boolean = True, Optional deep As Boolean = False, Optional localQuery As Boolean = False) As Boolean Implements ISAFObject.Requery
    Return mData.Requery(memberQuery, deep, localQuery)
  End Function

  ''' <summary>
  ''' The search direction defaults to FIRST when the caller gives none.
  ''' </summary>
  Function Find(vFind As String, Optional direction As SAFFindDirectionEnum = SAFFindDirectionEnum.SAFFindDirectionFIRST) As Boolean Implements ISAFObject.Find
    Return mData.Find(vFind, direction)
  End Function

  ''' <summary>
  ''' The new structure is applied to the inner object directly. The layout from InitFields is not
  ''' applied again afterwards.
  ''' </summary>
  Function ChangeStructure(newFields As ISAFFields) As Boolean Implements ISAFObject.ChangeStructure
    Return mData.ChangeStructure(newFields)
  End Function

  ReadOnly Property LinkProperty As ISAFProperty Implements ISAFObject.LinkProperty
    Get
      Return mData.LinkProperty
    End Get
  End Property

  ''' <summary>
  ''' A rows value of -1, the default, is passed on as it is, and so are the bookmark flag and the
  ''' optional start and field list.
  ''' </summary>
  Function GetRows(Optional rows As Integer = -1, Optional start As Object = Nothing, Optional fields As Object = Nothing, Optional includeBookmarks As Boolean = True) As Object Implements ISAFObject.GetRows
    Return mData.GetRows(rows, start, fields, includeBookmarks)
  End Function

  ''' <summary>
  ''' Returns the inner object's field collection, the same collection InitFields filled.
  ''' </summary>
  ReadOnly Property Fields As ISAFFields Implements ISAFObject.Fields
    Get
      Return mData.Fields
    End Get
  End Property

  ''' <summary>
  ''' Routes through the default Items property so that the dotted-path handling in its setter also
  ''' applies here.
  ''' </summary>
  Sub let_Field(pIndex As String, pValue As Object) Implements ISAFObject.let_Field
    Me(pIndex) = pValue
  End Sub

  ''' <summary>
  ''' Default property for field access by name. Reads go straight to the inner object. Writes take
  ''' one of three routes depending on the value and on whether the name contains a dot.
  ''' </summary>
  Default Property Items(pIndex As String) As Object Implements ISAFObject.Field
    Get
      ' Reading does not split dotted names. The whole name goes to the inner object, which
      ' decides how to resolve it.
      Return mData.Field(pIndex)
    End Get
    Set(pValue As Object)
      ' Reference values other than strings, such as objects and arrays, are assigned by object
      ' reference and never follow dotted paths. Strings are excluded here because they are
      ' reference types too, and they must go through let_Field like other plain values.
      If (IsReference(pValue) AndAlso Not (TypeOf pValue Is String)) Then
        mData.Field(pIndex) = pValue
      Else
        ' The name is split at the first dot only. A binary compare is given explicitly, and for a
        ' dot it gives the same result as a text compare.
        If (InStr(1, pIndex, ".", CompareMethod.Binary) > 0) Then
          ' Marks the inner object as linked before writing through the navigator.
          mData.let_Attributes(ISAFObjectAttributeEnum.SAFObjectAttributeLinked, True)
          ' For a name such as "IDX.NAME", Left gives "IDX", the field read here as the linked
          ' object, and Mid gives "NAME", the field set on it. Any further dots stay in the second
          ' part and are passed to that object unchanged.
          Dim mNavigator As ISAFObject = mData.Field(Left(pIndex, InStr(1, pIndex, ".", CompareMethod.Binary) - 1))
          mNavigator.Field(Mid(pIndex, InStr(1, pIndex, ".", CompareMethod.Binary) + 1)) = pValue
        Else
          ' A plain value with a simple name is written directly into the inner object's field.
          mData.let_Field(pIndex, pValue)
        End If
      End If
    End Set
  End Property

  ''' <summary>
  ''' Sort order is kept entirely by the inner object.
  ''' </summary>
  Property Order As String Implements ISAFObject.Order
    Get
      Return mData.Order
    End Get
    Set(pValue As String)
      mData.Order = pValue
    End Set
  End Property

  ''' <summary>
  ''' The filter string is stored and applied by the inner object. This wrapper neither reads nor
  ''' changes it.
  ''' </summary>
  Property Filter As String Implements ISAFObject.Filter
    Get
      Return mData.Filter
    End Get
    Set(pValue As String)
      mData.Filter = pValue
    End Set
  End Property

  ''' <summary>
  ''' Assigning a new query replaces the base SELECT set by InitFields for later queries.
  ''' </summary>
  Property Query As String Implements ISAFObject.Query
    Get
      Return mData.Query
    End Get
    Set(pValue As String)
      mData.Query = pValue
    End Set
  End Property

  ''' <summary>
  ''' BOF and EOF report the inner object's cursor position.
  ''' </summary>
  ReadOnly Property BOF() As Boolean Implements ISAFObject.BOF
    Get
      Return mData.BOF
    End Get
  End Property

  ReadOnly Property EOF() As Boolean Implements ISAFObject.EOF
    Get
      Return mData.EOF
    End Get
  End Property

  ''' <summary>
  ''' Bookmarks belong to the inner object, so one taken here can be restored through this property
  ''' or through the inner object itself.
  ''' </summary>
  Property Bookmark() As Object Implements ISAFObject.Bookmark
    Get
      Return mData.Bookmark
    End Get
    Set(pValue As Object)
      mData.Bookmark = pValue
    End Set
  End Property

  ''' <summary>
  ''' Routes through the attribute indexer, selected by the enum-typed index, so values go through
  ''' the same reference check as direct assignments.
  ''' </summary>
  Sub let_Attributes(pIndex As ISAFObjectAttributeEnum, pValue As Object) Implements ISAFObject.let_Attributes
    Me(pIndex) = pValue
  End Sub

  ''' <summary>
  ''' Attribute access overloads the default property by index type. The getter answers six
  ''' attributes itself and asks the inner object for all others. The setter sends every attribute
  ''' to the inner object, so assigning one of the six does not change what the getter returns for
  ''' it.
  ''' </summary>
  Default Property Items(index As ISAFObjectAttributeEnum) As Object Implements ISAFObject.Attributes
    Get
      Select Case index
        Case ISAFObjectAttributeEnum.SAFObjectAttributeCLUSTERED
          ' A new parameter set is built on each read, naming ID as both the clustered and the
          ' primary key. This uses mSAFConnect, so SAFConnect must be set first.
          Dim mParams As ISAFParams = mSAFConnect.Parent.newISAFParams
          SAFServFunctions.ParamsValue(mParams, "Clustered") = "ID"
          SAFServFunctions.ParamsValue(mParams, "Primary") = "ID"
          Return mParams
        Case ISAFObjectAttributeEnum.SAFObjectAttributeSECURITYCONDITION
          ' Returns a one-row, three-column array holding a type name, a column name and False.
          ' The row is built fresh on every read.
          Dim res(0, 2) As Object
          res(0, 0) = "WPTaxReturnExtras2"
          res(0, 1) = "IDWPTAXRETURNEXTRAS"
          res(0, 2) = False
          Return res
        ' Returns the wrapper's own error text, not the inner object's.
        Case ISAFObjectAttributeEnum.SAFObjectAttributeErrorDescription
          Return mErrorDescription
        ' DELETING and, just below, Recalc are always reported as False here, whatever the inner
        ' object holds.
        Case ISAFObjectAttributeEnum.SAFObjectAttributeDELETING
          Return False
        Case ISAFObjectAttributeEnum.SAFObjectAttributeRecalc
          Return False
        ' The help context ID is the fixed number returned here.
        Case ISAFObjectAttributeEnum.SAFObjectAttributeHELPCONTEXTID
          Return 3128
        Case Else
          ' Every other attribute comes from the inner object.
          Return mData.Attributes(index)
      End Select
    End Get
    Set(pValue As Object)
      ' Uses the same split as the field setter. Object and array values are assigned by
      ' reference, while strings and value types go through let_Attributes.
      If (IsReference(pValue) AndAlso Not (TypeOf pValue Is String)) Then
        mData.Attributes(index) = pValue
      Else
        mData.let_Attributes(index, pValue)
      End If
    End Set
  End Property

  ''' <summary>
  ''' The tag is stored in the inner object, not in this wrapper.
  ''' </summary>
  Property Tag() As Object Implements ISAFObject.Tag
    Get
      Return mData.Tag
    End Get
    Set(pValue As Object)
      mData.Tag = pValue
    End Set
  End Property

  ''' <summary>
  ''' This setter both stores the connection and builds the inner object, so it must be the first
  ''' member a caller uses.
  ''' </summary>
  Property SAFConnect() As ISAFConnect Implements ISAFObject.SAFConnect
    Get
      Return mSAFConnect
    End Get
    Set(pValue As ISAFConnect)
      mSAFConnect = pValue
      ' The inner object is created only on the first assignment. Assigning a different connection
      ' later updates mSAFConnect, used by Execute and the attribute getter, but the inner object
      ' keeps the connection it was first given.
      If (mData Is Nothing) Then
        mData = mSAFConnect.GetISAFObjectImpl
        ' The inner object is given this wrapper as its parent before its connection and fields
        ' are set.
        mData.Parent = Me
        mData.SAFConnect = mSAFConnect
        ' InitFields runs last because it needs the inner object to exist and to have its
        ' connection.
        InitFields()
      End If
    End Set
  End Property

  ''' <summary>
  ''' Stores the caller's parent reference only. Nothing else in this class reads it.
  ''' </summary>
  Property Parent() As ISAFObject Implements ISAFObject.Parent
    Get
      Return mParent
    End Get
    Set(pValue As ISAFObject)
      mParent = pValue
    End Set
  End Property

End Class
