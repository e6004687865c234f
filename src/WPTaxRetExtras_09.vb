Option Compare Text
Option Explicit On

Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.ServFunctions.SAFServFunctions

''' <summary>
''' COM clients create this record by the ProgId below. ClassInterfaceType.None means no class
''' interface is generated, so COM sees only ISAFObject. Public members that are not on that
''' interface, such as AfterUpdate, can only be reached from COM through Execute.
''' </summary>
<System.Runtime.InteropServices.ComVisible(True)>
<System.Runtime.InteropServices.ProgId("WPTaxRetExtras_09_NET.WPTaxRetExtras_09")>
<System.Runtime.InteropServices.ComDefaultInterface(GetType(ISAFObject))>
<System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.None)>
Public Class WPTaxRetExtras_09
    Implements ISAFObject

    ''' <summary>
    ''' The connection handed in through SAFConnect and shared by the whole class. Execute and the
    ''' saObjFieldsReference attribute both call its Parent to get new params, so both fail while it
    ''' is still Nothing. A later SAFConnect assignment replaces it here but is not passed on to
    ''' mData, so this field and mData's connection can differ.
    ''' </summary>
    Private mSAFConnect As ISAFConnect
    ''' <summary>
    ''' Created once, in the SAFConnect setter. It stays Nothing until then.
    ''' </summary>
    Private mData As ISAFObject
    ''' <summary>
    ''' Only stored and returned. mData's own Parent is set to this wrapper, never to this value.
    ''' </summary>
    Private mParent As ISAFObject
    ''' <summary>
    ''' Returned for saObjErrorDescription. This class never changes it from the empty string.
    ''' </summary>
    Private mErrorDescription As String = ""

    ''' <summary>
    ''' Always True. This property never consults mData and does not agree with the saObjIsValid
    ''' attribute, which returns False.
    ''' </summary>
    Private ReadOnly Property ISAFObject_IsValid() As Boolean Implements ISAFObject.IsValid
        Get
            ' Returns a constant and never touches mData, so it answers even before SAFConnect has
            ' been assigned, unlike almost every other member of this class, which forwards to
            ' mData.
            ISAFObject_IsValid = True
        End Get
    End Property

    ''' <summary>
    ''' Recalculates the reference fields of one record of this type, picked by an "ID=" filter. It
    ''' does nothing when the params carry no ID, and it always returns Nothing. Update never calls
    ''' this, so a recalculation only happens when a caller runs Execute("AfterUpdate").
    ''' </summary>
    Public Function AfterUpdate(ByRef pParams As ISAFParams) As Object

        ' Set at the start because nothing else assigns the result. The Call below throws away
        ' whatever CalculateRefFields yields, so a caller cannot tell from the return value
        ' whether a recalculation ran or was skipped.
        AfterUpdate = Nothing

        ' With no ID in the params there is no record to recalculate, so the call is skipped
        ' instead of running with an empty filter.
        If ParamsCount(pParams, "ID") >= 1 Then
            ' The ID is read with the same "1" argument that Execute uses when it writes pID. Keep
            ' the two in step so that Execute("AfterUpdate", , id) finds the ID it stored.
            Call CalculateRefFields(mSAFConnect, ISAFObject_SAFType, "ID=" & ParamsValue(pParams, "ID", "1"))
        End If

    End Function

    ''' <summary>
    ''' Dispatches a named command. "AfterUpdate" is handled here and every other name goes to
    ''' mData. Under Option Compare Text the name match ignores case. params is ByRef, so params
    ''' created here are handed back to the caller's variable.
    ''' </summary>
    Private Function ISAFObject_Execute(ByVal name As String, Optional ByRef params As ISAFParams = Nothing, Optional ByVal pID As Integer = 0) As Object Implements ISAFObject.Execute

        ' pID is only used when the caller supplies no params. If params are passed in, their own
        ' ID entries win and pID is ignored.
        If params Is Nothing Then
            ' Needs mSAFConnect to be set. Before that this line fails.
            params = mSAFConnect.Parent.newISAFParams

            ' An Integer used as a Boolean: any nonzero ID, negative ones included, is stored. 0
            ' means "no ID", so a record with ID 0 cannot be chosen through pID.
            If pID Then
                ' Worked example: Execute("AfterUpdate", , 42) with no params stores 42 under ID
                ' here. AfterUpdate then finds one ID entry and passes the filter "ID=42".
                ' Execute("Requery") with pID left at 0 still gets a new, empty params object,
                ' which is then handed to mData.
                ParamsValue(params, "ID", "1") = pID
            End If
        End If

        ' Only one command name is handled locally. To add another local command, add a Case here
        ' and a Public method like AfterUpdate, because COM clients see only ISAFObject and cannot
        ' call such a method directly.
        Select Case name
            ' If the caller passes its own params without an ID entry, execution still lands here.
            ' AfterUpdate then returns Nothing without recalculating, whatever value pID had.
            Case "AfterUpdate"
                ' params goes on ByRef and AfterUpdate only reads it. The object the caller gets
                ' back is therefore the one created above or the one the caller passed in.
                ISAFObject_Execute = AfterUpdate(params)
            ' Every other name is forwarded as it was given, including names mData may not
            ' recognise. mData alone decides what an unknown name does.
            Case Else
                ' pID has already gone into params when needed, so 0 is passed on to avoid giving
                ' mData a second ID.
                ISAFObject_Execute = mData.Execute(name, params, 0)
        End Select

    End Function

    ''' <summary>
    ''' Builds the field list for mData from scratch. Because of .Clear, calling this again replaces
    ''' the list instead of adding to it. The order of the Add calls sets the field order in the
    ''' collection. Names must match the columns of WPTAXRETEXTRAS_09, since the query below selects
    ''' every column.
    ''' </summary>
    Private Sub InitFields()

        ' One variable serves every field. newField is called again before each With block, so
        ' each Add receives its own field object instead of the previous one with new settings.
        Dim f As ISAFField
        ' A local handle on mData.Fields. newField and Add below are both called on it, so new
        ' fields are created by, and added to, the same collection.
        Dim fields As ISAFFields

        ' Reads mData, so InitFields can only run after the SAFConnect setter has created mData.
        ' Called any earlier, it fails on this line.
        fields = mData.Fields
        ' Everything up to End With sits inside this block. The Query assignment at the end names
        ' mData explicitly, so it does not depend on the With target.
        With fields

            ' Removes any fields mData already had, so the list below is the whole structure.
            .Clear()
            ' ID is the first field in the collection, ahead of SYS_FLAGS and all the line fields.
            f = fields.newField
            With f
                ' This name is what saObjFieldsReference reports for Clustered and Primary, what
                ' AfterUpdate builds its "ID=" filter on, and the key Execute uses in params.
                ' Renaming it here without those places breaks the key reporting and the
                ' recalculation.
                .Name = "ID"
                ' FldTypeLong. Among the other whole-number fields, L4R22MONTH and L4R22YEAR also
                ' use FldTypeLong, while SYS_FLAGS, MONTHNUM and YEARNUM use FldTypeInteger.
                ' Choose the type to match when adding a similar field.
                .FType = SAFDataType.FldTypeLong
                ' The key field: numbered automatically, hidden, and unique through its index.
                ' saObjFieldsReference also names it as the clustered and primary key.
                .Attributes(ISAFFieldAttributeEnum.saAutoincrement) = True
                ' ID is not marked saEditable, unlike every line field below, so its value is left
                ' to the autoincrement setting.
                .Attributes(ISAFFieldAttributeEnum.saInvisible) = True
                ' No other field in this method is given an IndexType. Uniqueness is enforced only
                ' on ID.
                .IndexType = IndexTypeEnum.saNoDuplicateIndex
            End With
            ' Add puts f into the collection. f is then pointed at a new field at once, so the
            ' object just added is not changed again by this method.
            .Add(f)

            ' Second field. Like ID it is hidden, but it is not autoincrement and has no index, so
            ' its value is whatever mData or the store supplies.
            f = fields.newField
            With f
                ' Hidden system field. It is neither editable nor indexed here.
                .Name = "SYS_FLAGS"
                ' Integer rather than Long, the same type later used for MONTHNUM and YEARNUM.
                .FType = SAFDataType.FldTypeInteger
                .Attributes(ISAFFieldAttributeEnum.saInvisible) = True
            End With
            .Add(f)
            ' The line fields start here. From L4R1 through YEARNUM, every field is marked
            ' saEditable and none is hidden.
            f = fields.newField
            With f
                ' Amount fields come in pairs: a value line and a matching REF line of the same
                ' name. CalculateRefFields, called from AfterUpdate, recalculates reference
                ' fields. When you add a line, add its REF partner so the pair stays complete.
                .Name = "L4R1"
                ' Every amount line and every REF line uses FldTypeCurrency. Only ID, SYS_FLAGS,
                ' the four NAME fields and the four month and year fields use other types.
                .FType = SAFDataType.FldTypeCurrency
                ' REF fields are marked saEditable too, so REF values can be written through Field
                ' like any line value, not only by the recalculation.
                .Attributes(ISAFFieldAttributeEnum.saEditable) = True
            End With
            .Add(f)
            f = fields.newField
            With f
                .Name = "L4R10"
                .FType = SAFDataType.FldTypeCurrency
                .Attributes(ISAFFieldAttributeEnum.saEditable) = True
            End With
            .Add(f)
            f = fields.newField
            With f
                ' Each REF field has the same currency type and editable flag as its value field,
                ' so the two members of a pair always share a type.
                .Name = "L4R10REF"
                .FType = SAFDataType.FldTypeCurrency
                .Attributes(ISAFFieldAttributeEnum.saEditable) = True
            End With
            .Add(f)
            f = fields.newField
            With f
                .Name = "L4R11"
                .FType = SAFDataType.FldTypeCurrency
                .Attributes(ISAFFieldAttributeEnum.saEditable) = True
            End With
            .Add(f)
            f = fields.newField
            With f
                ' A text name field placed between L4R11 and L4R11REF. Lines L4R11 through L4R14
                ' each have one, and none of the NAME fields has a REF partner.
                .Name = "L4R11NAME"
                .FType = SAFDataType.FldTypeText
                ' Size caps the text length. All four NAME fields use the same size.
                .Size = 127
                ' saHandleIdent is set only on the four NAME fields in this list, so they are the
                ' only fields carrying that attribute.
                .Attributes(ISAFFieldAttributeEnum.saHandleIdent) = True
                .Attributes(ISAFFieldAttributeEnum.saEditable) = True
            End With
            .Add(f)
            f = fields.newField
            With f
                .Name = "L4R11REF"
                .FType = SAFDataType.FldTypeCurrency
                .Attributes(ISAFFieldAttributeEnum.saEditable) = True
            End With
            .Add(f)
            f = fields.newField
            With f
                .Name = "L4R12"
                .FType = SAFDataType.FldTypeCurrency
                .Attributes(ISAFFieldAttributeEnum.saEditable) = True
            End With
            .Add(f)
            f = fields.newField
            With f
                .Name = "L4R12NAME"
                .FType = SAFDataType.FldTypeText
                .Size = 127
                ' Same attribute pair as L4R11NAME: identifier handling plus editable.
                .Attributes(ISAFFieldAttributeEnum.saHandleIdent) = True
                .Attributes(ISAFFieldAttributeEnum.saEditable) = True
            End With
            .Add(f)
            f = fields.newField
            With f
                .Name = "L4R12REF"
                .FType = SAFDataType.FldTypeCurrency
                .Attributes(ISAFFieldAttributeEnum.saEditable) = True
            End With
            .Add(f)
            f = fields.newField
            With f
                .Name = "L4R13"
                .FType = SAFDataType.FldTypeCurrency
                .Attributes(ISAFFieldAttributeEnum.saEditable) = True
            End With
            .Add(f)
            f = fields.newField
            With f
                .Name = "L4R13NAME"
                .FType = SAFDataType.FldTypeText
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.saHandleIdent) = True
                .Attributes(ISAFFieldAttributeEnum.saEditable) = True
            End With
            .Add(f)
            f = fields.newField
            With f
                .Name = "L4R13REF"
                .FType = SAFDataType.FldTypeCurrency
                .Attributes(ISAFFieldAttributeEnum.saEditable) = True
            End With
            .Add(f)
            f = fields.newField
            With f
                .Name = "L4R14"
                .FType = SAFDataType.FldTypeCurrency
                .Attributes(ISAFFieldAttributeEnum.saEditable) = True
            End With
            .Add(f)
            f = fields.newField
            With f
                .Name = "L4R14NAME"
                .FType = SAFDataType.FldTypeText
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.saHandleIdent) = True
                .Attributes(ISAFFieldAttributeEnum.saEditable) = True
            End With
            .Add(f)
            f = fields.newField
            With f
                .Name = "L4R14REF"
                .FType = SAFDataType.FldTypeCurrency
                .Attributes(ISAFFieldAttributeEnum.saEditable) = True
            End With
            .Add(f)
            f = fields.newField
            With f
                .Name = "L4R16"
                .FType = SAFDataType.FldTypeCurrency
                .Attributes(ISAFFieldAttributeEnum.saEditable) = True
            End With
            .Add(f)
            f = fields.newField
            With f
                .Name = "L4R16REF"
                .FType = SAFDataType.FldTypeCurrency
                .Attributes(ISAFFieldAttributeEnum.saEditable) = True
            End With
            .Add(f)
            f = fields.newField
            With f
                .Name = "L4R17"
                .FType = SAFDataType.FldTypeCurrency
                .Attributes(ISAFFieldAttributeEnum.saEditable) = True
            End With
            .Add(f)
            f = fields.newField
            With f
                .Name = "L4R17REF"
                .FType = SAFDataType.FldTypeCurrency
                .Attributes(ISAFFieldAttributeEnum.saEditable) = True
            End With
            .Add(f)
            f = fields.newField
            With f
                ' L4R1REF is added here, after L4R17REF, not next to L4R1. A value field and its
                ' REF partner are therefore not always neighbours in the collection, so code that
                ' pairs them should look fields up by name, not by position.
                .Name = "L4R1REF"
                .FType = SAFDataType.FldTypeCurrency
                .Attributes(ISAFFieldAttributeEnum.saEditable) = True
            End With
            .Add(f)
            f = fields.newField
            With f
                ' L4R2 comes before L4R21 and L4R22, and its partner L4R2REF only appears after
                ' the L4R22 fields.
                .Name = "L4R2"
                .FType = SAFDataType.FldTypeCurrency
                .Attributes(ISAFFieldAttributeEnum.saEditable) = True
            End With
            .Add(f)
            f = fields.newField
            With f
                .Name = "L4R21"
                .FType = SAFDataType.FldTypeCurrency
                .Attributes(ISAFFieldAttributeEnum.saEditable) = True
            End With
            .Add(f)
            f = fields.newField
            With f
                .Name = "L4R21REF"
                .FType = SAFDataType.FldTypeCurrency
                .Attributes(ISAFFieldAttributeEnum.saEditable) = True
            End With
            .Add(f)
            f = fields.newField
            With f
                ' L4R22 has its own REF plus two currency sub-lines, L4R22_1 and L4R22_2, each
                ' with a REF, and a month and a year field.
                .Name = "L4R22"
                .FType = SAFDataType.FldTypeCurrency
                .Attributes(ISAFFieldAttributeEnum.saEditable) = True
            End With
            .Add(f)
            f = fields.newField
            With f
                .Name = "L4R22_1"
                .FType = SAFDataType.FldTypeCurrency
                .Attributes(ISAFFieldAttributeEnum.saEditable) = True
            End With
            .Add(f)
            f = fields.newField
            With f
                .Name = "L4R22_1REF"
                .FType = SAFDataType.FldTypeCurrency
                .Attributes(ISAFFieldAttributeEnum.saEditable) = True
            End With
            .Add(f)
            f = fields.newField
            With f
                .Name = "L4R22_2"
                .FType = SAFDataType.FldTypeCurrency
                .Attributes(ISAFFieldAttributeEnum.saEditable) = True
            End With
            .Add(f)
            f = fields.newField
            With f
                .Name = "L4R22_2REF"
                .FType = SAFDataType.FldTypeCurrency
                .Attributes(ISAFFieldAttributeEnum.saEditable) = True
            End With
            .Add(f)
            f = fields.newField
            With f
                ' FldTypeLong whole number rather than currency, while MONTHNUM and YEARNUM at the
                ' end are FldTypeInteger.
                .Name = "L4R22MONTH"
                .FType = SAFDataType.FldTypeLong
                .Attributes(ISAFFieldAttributeEnum.saEditable) = True
            End With
            .Add(f)
            f = fields.newField
            With f
                .Name = "L4R22REF"
                .FType = SAFDataType.FldTypeCurrency
                .Attributes(ISAFFieldAttributeEnum.saEditable) = True
            End With
            .Add(f)
            f = fields.newField
            With f
                ' Year partner of L4R22MONTH. Neither field of this pair has a REF field.
                .Name = "L4R22YEAR"
                .FType = SAFDataType.FldTypeLong
                .Attributes(ISAFFieldAttributeEnum.saEditable) = True
            End With
            .Add(f)
            f = fields.newField
            With f
                .Name = "L4R2REF"
                .FType = SAFDataType.FldTypeCurrency
                .Attributes(ISAFFieldAttributeEnum.saEditable) = True
            End With
            .Add(f)
            f = fields.newField
            With f
                .Name = "L4R3"
                .FType = SAFDataType.FldTypeCurrency
                .Attributes(ISAFFieldAttributeEnum.saEditable) = True
            End With
            .Add(f)
            f = fields.newField
            With f
                .Name = "L4R3REF"
                .FType = SAFDataType.FldTypeCurrency
                .Attributes(ISAFFieldAttributeEnum.saEditable) = True
            End With
            .Add(f)
            f = fields.newField
            With f
                .Name = "L4R4"
                .FType = SAFDataType.FldTypeCurrency
                .Attributes(ISAFFieldAttributeEnum.saEditable) = True
            End With
            .Add(f)
            f = fields.newField
            With f
                .Name = "L4R4REF"
                .FType = SAFDataType.FldTypeCurrency
                .Attributes(ISAFFieldAttributeEnum.saEditable) = True
            End With
            .Add(f)
            f = fields.newField
            With f
                .Name = "L4R5"
                .FType = SAFDataType.FldTypeCurrency
                .Attributes(ISAFFieldAttributeEnum.saEditable) = True
            End With
            .Add(f)
            f = fields.newField
            With f
                .Name = "L4R5REF"
                .FType = SAFDataType.FldTypeCurrency
                .Attributes(ISAFFieldAttributeEnum.saEditable) = True
            End With
            .Add(f)
            f = fields.newField
            With f
                ' L4 rows 6, 7 and 8 are held only as _1 and _2 sub-lines, each with its own REF.
                .Name = "L4R6_1"
                .FType = SAFDataType.FldTypeCurrency
                .Attributes(ISAFFieldAttributeEnum.saEditable) = True
            End With
            .Add(f)
            f = fields.newField
            With f
                .Name = "L4R6_1REF"
                .FType = SAFDataType.FldTypeCurrency
                .Attributes(ISAFFieldAttributeEnum.saEditable) = True
            End With
            .Add(f)
            f = fields.newField
            With f
                .Name = "L4R6_2"
                .FType = SAFDataType.FldTypeCurrency
                .Attributes(ISAFFieldAttributeEnum.saEditable) = True
            End With
            .Add(f)
            f = fields.newField
            With f
                .Name = "L4R6_2REF"
                .FType = SAFDataType.FldTypeCurrency
                .Attributes(ISAFFieldAttributeEnum.saEditable) = True
            End With
            .Add(f)
            f = fields.newField
            With f
                .Name = "L4R7_1"
                .FType = SAFDataType.FldTypeCurrency
                .Attributes(ISAFFieldAttributeEnum.saEditable) = True
            End With
            .Add(f)
            f = fields.newField
            With f
                .Name = "L4R7_1REF"
                .FType = SAFDataType.FldTypeCurrency
                .Attributes(ISAFFieldAttributeEnum.saEditable) = True
            End With
            .Add(f)
            f = fields.newField
            With f
                .Name = "L4R7_2"
                .FType = SAFDataType.FldTypeCurrency
                .Attributes(ISAFFieldAttributeEnum.saEditable) = True
            End With
            .Add(f)
            f = fields.newField
            With f
                .Name = "L4R7_2REF"
                .FType = SAFDataType.FldTypeCurrency
                .Attributes(ISAFFieldAttributeEnum.saEditable) = True
            End With
            .Add(f)
            f = fields.newField
            With f
                .Name = "L4R8_1"
                .FType = SAFDataType.FldTypeCurrency
                .Attributes(ISAFFieldAttributeEnum.saEditable) = True
            End With
            .Add(f)
            f = fields.newField
            With f
                .Name = "L4R8_1REF"
                .FType = SAFDataType.FldTypeCurrency
                .Attributes(ISAFFieldAttributeEnum.saEditable) = True
            End With
            .Add(f)
            f = fields.newField
            With f
                .Name = "L4R8_2"
                .FType = SAFDataType.FldTypeCurrency
                .Attributes(ISAFFieldAttributeEnum.saEditable) = True
            End With
            .Add(f)
            f = fields.newField
            With f
                .Name = "L4R8_2REF"
                .FType = SAFDataType.FldTypeCurrency
                .Attributes(ISAFFieldAttributeEnum.saEditable) = True
            End With
            .Add(f)
            f = fields.newField
            With f
                .Name = "L4R9"
                .FType = SAFDataType.FldTypeCurrency
                .Attributes(ISAFFieldAttributeEnum.saEditable) = True
            End With
            .Add(f)
            f = fields.newField
            With f
                .Name = "L4R9REF"
                .FType = SAFDataType.FldTypeCurrency
                .Attributes(ISAFFieldAttributeEnum.saEditable) = True
            End With
            .Add(f)
            f = fields.newField
            With f
                ' The L5 group has five value lines: L5R1, L5R13, L5R23, L5R3 and L5R6. Each has a
                ' REF.
                .Name = "L5R1"
                .FType = SAFDataType.FldTypeCurrency
                .Attributes(ISAFFieldAttributeEnum.saEditable) = True
            End With
            .Add(f)
            f = fields.newField
            With f
                .Name = "L5R13"
                .FType = SAFDataType.FldTypeCurrency
                .Attributes(ISAFFieldAttributeEnum.saEditable) = True
            End With
            .Add(f)
            f = fields.newField
            With f
                .Name = "L5R13REF"
                .FType = SAFDataType.FldTypeCurrency
                .Attributes(ISAFFieldAttributeEnum.saEditable) = True
            End With
            .Add(f)
            f = fields.newField
            With f
                .Name = "L5R1REF"
                .FType = SAFDataType.FldTypeCurrency
                .Attributes(ISAFFieldAttributeEnum.saEditable) = True
            End With
            .Add(f)
            f = fields.newField
            With f
                .Name = "L5R23"
                .FType = SAFDataType.FldTypeCurrency
                .Attributes(ISAFFieldAttributeEnum.saEditable) = True
            End With
            .Add(f)
            f = fields.newField
            With f
                .Name = "L5R23REF"
                .FType = SAFDataType.FldTypeCurrency
                .Attributes(ISAFFieldAttributeEnum.saEditable) = True
            End With
            .Add(f)
            f = fields.newField
            With f
                .Name = "L5R3"
                .FType = SAFDataType.FldTypeCurrency
                .Attributes(ISAFFieldAttributeEnum.saEditable) = True
            End With
            .Add(f)
            f = fields.newField
            With f
                .Name = "L5R3REF"
                .FType = SAFDataType.FldTypeCurrency
                .Attributes(ISAFFieldAttributeEnum.saEditable) = True
            End With
            .Add(f)
            f = fields.newField
            With f
                .Name = "L5R6"
                .FType = SAFDataType.FldTypeCurrency
                .Attributes(ISAFFieldAttributeEnum.saEditable) = True
            End With
            .Add(f)
            f = fields.newField
            With f
                .Name = "L5R6REF"
                .FType = SAFDataType.FldTypeCurrency
                .Attributes(ISAFFieldAttributeEnum.saEditable) = True
            End With
            .Add(f)
            f = fields.newField
            With f
                ' L6R1 has its own value and REF, plus sub-lines _1, _2, _3 and _6, each paired
                ' with a REF.
                .Name = "L6R1"
                .FType = SAFDataType.FldTypeCurrency
                .Attributes(ISAFFieldAttributeEnum.saEditable) = True
            End With
            .Add(f)
            f = fields.newField
            With f
                .Name = "L6R1_1"
                .FType = SAFDataType.FldTypeCurrency
                .Attributes(ISAFFieldAttributeEnum.saEditable) = True
            End With
            .Add(f)
            f = fields.newField
            With f
                .Name = "L6R1_1REF"
                .FType = SAFDataType.FldTypeCurrency
                .Attributes(ISAFFieldAttributeEnum.saEditable) = True
            End With
            .Add(f)
            f = fields.newField
            With f
                .Name = "L6R1_2"
                .FType = SAFDataType.FldTypeCurrency
                .Attributes(ISAFFieldAttributeEnum.saEditable) = True
            End With
            .Add(f)
            f = fields.newField
            With f
                .Name = "L6R1_2REF"
                .FType = SAFDataType.FldTypeCurrency
                .Attributes(ISAFFieldAttributeEnum.saEditable) = True
            End With
            .Add(f)
            f = fields.newField
            With f
                .Name = "L6R1_3"
                .FType = SAFDataType.FldTypeCurrency
                .Attributes(ISAFFieldAttributeEnum.saEditable) = True
            End With
            .Add(f)
            f = fields.newField
            With f
                .Name = "L6R1_3REF"
                .FType = SAFDataType.FldTypeCurrency
                .Attributes(ISAFFieldAttributeEnum.saEditable) = True
            End With
            .Add(f)
            f = fields.newField
            With f
                .Name = "L6R1_6"
                .FType = SAFDataType.FldTypeCurrency
                .Attributes(ISAFFieldAttributeEnum.saEditable) = True
            End With
            .Add(f)
            f = fields.newField
            With f
                .Name = "L6R1_6REF"
                .FType = SAFDataType.FldTypeCurrency
                .Attributes(ISAFFieldAttributeEnum.saEditable) = True
            End With
            .Add(f)
            f = fields.newField
            With f
                ' The two-digit L6 lines run from L6R10 to L6R18 here, with L6R1REF only added
                ' after L6R18REF.
                .Name = "L6R10"
                .FType = SAFDataType.FldTypeCurrency
                .Attributes(ISAFFieldAttributeEnum.saEditable) = True
            End With
            .Add(f)
            f = fields.newField
            With f
                .Name = "L6R10REF"
                .FType = SAFDataType.FldTypeCurrency
                .Attributes(ISAFFieldAttributeEnum.saEditable) = True
            End With
            .Add(f)
            f = fields.newField
            With f
                .Name = "L6R11"
                .FType = SAFDataType.FldTypeCurrency
                .Attributes(ISAFFieldAttributeEnum.saEditable) = True
            End With
            .Add(f)
            f = fields.newField
            With f
                .Name = "L6R11REF"
                .FType = SAFDataType.FldTypeCurrency
                .Attributes(ISAFFieldAttributeEnum.saEditable) = True
            End With
            .Add(f)
            f = fields.newField
            With f
                .Name = "L6R12"
                .FType = SAFDataType.FldTypeCurrency
                .Attributes(ISAFFieldAttributeEnum.saEditable) = True
            End With
            .Add(f)
            f = fields.newField
            With f
                .Name = "L6R12REF"
                .FType = SAFDataType.FldTypeCurrency
                .Attributes(ISAFFieldAttributeEnum.saEditable) = True
            End With
            .Add(f)
            f = fields.newField
            With f
                .Name = "L6R13"
                .FType = SAFDataType.FldTypeCurrency
                .Attributes(ISAFFieldAttributeEnum.saEditable) = True
            End With
            .Add(f)
            f = fields.newField
            With f
                .Name = "L6R13REF"
                .FType = SAFDataType.FldTypeCurrency
                .Attributes(ISAFFieldAttributeEnum.saEditable) = True
            End With
            .Add(f)
            f = fields.newField
            With f
                .Name = "L6R14"
                .FType = SAFDataType.FldTypeCurrency
                .Attributes(ISAFFieldAttributeEnum.saEditable) = True
            End With
            .Add(f)
            f = fields.newField
            With f
                .Name = "L6R14REF"
                .FType = SAFDataType.FldTypeCurrency
                .Attributes(ISAFFieldAttributeEnum.saEditable) = True
            End With
            .Add(f)
            f = fields.newField
            With f
                .Name = "L6R15"
                .FType = SAFDataType.FldTypeCurrency
                .Attributes(ISAFFieldAttributeEnum.saEditable) = True
            End With
            .Add(f)
            f = fields.newField
            With f
                .Name = "L6R15REF"
                .FType = SAFDataType.FldTypeCurrency
                .Attributes(ISAFFieldAttributeEnum.saEditable) = True
            End With
            .Add(f)
            f = fields.newField
            With f
                .Name = "L6R16"
                .FType = SAFDataType.FldTypeCurrency
                .Attributes(ISAFFieldAttributeEnum.saEditable) = True
            End With
            .Add(f)
            f = fields.newField
            With f
                .Name = "L6R16REF"
                .FType = SAFDataType.FldTypeCurrency
                .Attributes(ISAFFieldAttributeEnum.saEditable) = True
            End With
            .Add(f)
            f = fields.newField
            With f
                .Name = "L6R17"
                .FType = SAFDataType.FldTypeCurrency
                .Attributes(ISAFFieldAttributeEnum.saEditable) = True
            End With
            .Add(f)
            f = fields.newField
            With f
                .Name = "L6R17REF"
                .FType = SAFDataType.FldTypeCurrency
                .Attributes(ISAFFieldAttributeEnum.saEditable) = True
            End With
            .Add(f)
            f = fields.newField
            With f
                .Name = "L6R18"
                .FType = SAFDataType.FldTypeCurrency
                .Attributes(ISAFFieldAttributeEnum.saEditable) = True
            End With
            .Add(f)
            f = fields.newField
            With f
                .Name = "L6R18REF"
                .FType = SAFDataType.FldTypeCurrency
                .Attributes(ISAFFieldAttributeEnum.saEditable) = True
            End With
            .Add(f)
            f = fields.newField
            With f
                .Name = "L6R1REF"
                .FType = SAFDataType.FldTypeCurrency
                .Attributes(ISAFFieldAttributeEnum.saEditable) = True
            End With
            .Add(f)
            f = fields.newField
            With f
                ' L6R2 here and L6R3 below are held only as sub-lines _1, _2 and _5, each with a
                ' REF.
                .Name = "L6R2_1"
                .FType = SAFDataType.FldTypeCurrency
                .Attributes(ISAFFieldAttributeEnum.saEditable) = True
            End With
            .Add(f)
            f = fields.newField
            With f
                .Name = "L6R2_1REF"
                .FType = SAFDataType.FldTypeCurrency
                .Attributes(ISAFFieldAttributeEnum.saEditable) = True
            End With
            .Add(f)
            f = fields.newField
            With f
                .Name = "L6R2_2"
                .FType = SAFDataType.FldTypeCurrency
                .Attributes(ISAFFieldAttributeEnum.saEditable) = True
            End With
            .Add(f)
            f = fields.newField
            With f
                .Name = "L6R2_2REF"
                .FType = SAFDataType.FldTypeCurrency
                .Attributes(ISAFFieldAttributeEnum.saEditable) = True
            End With
            .Add(f)
            f = fields.newField
            With f
                .Name = "L6R2_5"
                .FType = SAFDataType.FldTypeCurrency
                .Attributes(ISAFFieldAttributeEnum.saEditable) = True
            End With
            .Add(f)
            f = fields.newField
            With f
                .Name = "L6R2_5REF"
                .FType = SAFDataType.FldTypeCurrency
                .Attributes(ISAFFieldAttributeEnum.saEditable) = True
            End With
            .Add(f)
            f = fields.newField
            With f
                ' L6R20 through L6R25 follow, each a currency line with its REF, before the L6R3
                ' sub-lines.
                .Name = "L6R20"
                .FType = SAFDataType.FldTypeCurrency
                .Attributes(ISAFFieldAttributeEnum.saEditable) = True
            End With
            .Add(f)
            f = fields.newField
            With f
                .Name = "L6R20REF"
                .FType = SAFDataType.FldTypeCurrency
                .Attributes(ISAFFieldAttributeEnum.saEditable) = True
            End With
            .Add(f)
            f = fields.newField
            With f
                .Name = "L6R21"
                .FType = SAFDataType.FldTypeCurrency
                .Attributes(ISAFFieldAttributeEnum.saEditable) = True
            End With
            .Add(f)
            f = fields.newField
            With f
                .Name = "L6R21REF"
                .FType = SAFDataType.FldTypeCurrency
                .Attributes(ISAFFieldAttributeEnum.saEditable) = True
            End With
            .Add(f)
            f = fields.newField
            With f
                .Name = "L6R22"
                .FType = SAFDataType.FldTypeCurrency
                .Attributes(ISAFFieldAttributeEnum.saEditable) = True
            End With
            .Add(f)
            f = fields.newField
            With f
                .Name = "L6R22REF"
                .FType = SAFDataType.FldTypeCurrency
                .Attributes(ISAFFieldAttributeEnum.saEditable) = True
            End With
            .Add(f)
            f = fields.newField
            With f
                .Name = "L6R23"
                .FType = SAFDataType.FldTypeCurrency
                .Attributes(ISAFFieldAttributeEnum.saEditable) = True
            End With
            .Add(f)
            f = fields.newField
            With f
                .Name = "L6R23REF"
                .FType = SAFDataType.FldTypeCurrency
                .Attributes(ISAFFieldAttributeEnum.saEditable) = True
            End With
            .Add(f)
            f = fields.newField
            With f
                .Name = "L6R24"
                .FType = SAFDataType.FldTypeCurrency
                .Attributes(ISAFFieldAttributeEnum.saEditable) = True
            End With
            .Add(f)
            f = fields.newField
            With f
                .Name = "L6R24REF"
                .FType = SAFDataType.FldTypeCurrency
                .Attributes(ISAFFieldAttributeEnum.saEditable) = True
            End With
            .Add(f)
            f = fields.newField
            With f
                .Name = "L6R25"
                .FType = SAFDataType.FldTypeCurrency
                .Attributes(ISAFFieldAttributeEnum.saEditable) = True
            End With
            .Add(f)
            f = fields.newField
            With f
                .Name = "L6R25REF"
                .FType = SAFDataType.FldTypeCurrency
                .Attributes(ISAFFieldAttributeEnum.saEditable) = True
            End With
            .Add(f)
            f = fields.newField
            With f
                .Name = "L6R3_1"
                .FType = SAFDataType.FldTypeCurrency
                .Attributes(ISAFFieldAttributeEnum.saEditable) = True
            End With
            .Add(f)
            f = fields.newField
            With f
                .Name = "L6R3_1REF"
                .FType = SAFDataType.FldTypeCurrency
                .Attributes(ISAFFieldAttributeEnum.saEditable) = True
            End With
            .Add(f)
            f = fields.newField
            With f
                .Name = "L6R3_2"
                .FType = SAFDataType.FldTypeCurrency
                .Attributes(ISAFFieldAttributeEnum.saEditable) = True
            End With
            .Add(f)
            f = fields.newField
            With f
                .Name = "L6R3_2REF"
                .FType = SAFDataType.FldTypeCurrency
                .Attributes(ISAFFieldAttributeEnum.saEditable) = True
            End With
            .Add(f)
            f = fields.newField
            With f
                .Name = "L6R3_5"
                .FType = SAFDataType.FldTypeCurrency
                .Attributes(ISAFFieldAttributeEnum.saEditable) = True
            End With
            .Add(f)
            f = fields.newField
            With f
                .Name = "L6R3_5REF"
                .FType = SAFDataType.FldTypeCurrency
                .Attributes(ISAFFieldAttributeEnum.saEditable) = True
            End With
            .Add(f)
            f = fields.newField
            With f
                ' Last field of the L6 group.
                .Name = "L6R6"
                .FType = SAFDataType.FldTypeCurrency
                .Attributes(ISAFFieldAttributeEnum.saEditable) = True
            End With
            .Add(f)
            f = fields.newField
            With f
                .Name = "L6R6REF"
                .FType = SAFDataType.FldTypeCurrency
                .Attributes(ISAFFieldAttributeEnum.saEditable) = True
            End With
            .Add(f)
            f = fields.newField
            With f
                .Name = "L7R1"
                .FType = SAFDataType.FldTypeCurrency
                .Attributes(ISAFFieldAttributeEnum.saEditable) = True
            End With
            .Add(f)
            f = fields.newField
            With f
                .Name = "L7R12"
                .FType = SAFDataType.FldTypeCurrency
                .Attributes(ISAFFieldAttributeEnum.saEditable) = True
            End With
            .Add(f)
            f = fields.newField
            With f
                .Name = "L7R12REF"
                .FType = SAFDataType.FldTypeCurrency
                .Attributes(ISAFFieldAttributeEnum.saEditable) = True
            End With
            .Add(f)
            f = fields.newField
            With f
                .Name = "L7R13"
                .FType = SAFDataType.FldTypeCurrency
                .Attributes(ISAFFieldAttributeEnum.saEditable) = True
            End With
            .Add(f)
            f = fields.newField
            With f
                .Name = "L7R13REF"
                .FType = SAFDataType.FldTypeCurrency
                .Attributes(ISAFFieldAttributeEnum.saEditable) = True
            End With
            .Add(f)
            f = fields.newField
            With f
                .Name = "L7R1REF"
                .FType = SAFDataType.FldTypeCurrency
                .Attributes(ISAFFieldAttributeEnum.saEditable) = True
            End With
            .Add(f)
            f = fields.newField
            With f
                .Name = "L7R4"
                .FType = SAFDataType.FldTypeCurrency
                .Attributes(ISAFFieldAttributeEnum.saEditable) = True
            End With
            .Add(f)
            f = fields.newField
            With f
                .Name = "L7R4REF"
                .FType = SAFDataType.FldTypeCurrency
                .Attributes(ISAFFieldAttributeEnum.saEditable) = True
            End With
            .Add(f)
            f = fields.newField
            With f
                .Name = "L7R7"
                .FType = SAFDataType.FldTypeCurrency
                .Attributes(ISAFFieldAttributeEnum.saEditable) = True
            End With
            .Add(f)
            f = fields.newField
            With f
                .Name = "L7R7REF"
                .FType = SAFDataType.FldTypeCurrency
                .Attributes(ISAFFieldAttributeEnum.saEditable) = True
            End With
            .Add(f)
            f = fields.newField
            With f
                ' Table T1, rows 1 to 7, each with a REF. The T5 block below uses the same layout.
                .Name = "L7T1R1"
                .FType = SAFDataType.FldTypeCurrency
                .Attributes(ISAFFieldAttributeEnum.saEditable) = True
            End With
            .Add(f)
            f = fields.newField
            With f
                .Name = "L7T1R1REF"
                .FType = SAFDataType.FldTypeCurrency
                .Attributes(ISAFFieldAttributeEnum.saEditable) = True
            End With
            .Add(f)
            f = fields.newField
            With f
                .Name = "L7T1R2"
                .FType = SAFDataType.FldTypeCurrency
                .Attributes(ISAFFieldAttributeEnum.saEditable) = True
            End With
            .Add(f)
            f = fields.newField
            With f
                .Name = "L7T1R2REF"
                .FType = SAFDataType.FldTypeCurrency
                .Attributes(ISAFFieldAttributeEnum.saEditable) = True
            End With
            .Add(f)
            f = fields.newField
            With f
                .Name = "L7T1R3"
                .FType = SAFDataType.FldTypeCurrency
                .Attributes(ISAFFieldAttributeEnum.saEditable) = True
            End With
            .Add(f)
            f = fields.newField
            With f
                .Name = "L7T1R3REF"
                .FType = SAFDataType.FldTypeCurrency
                .Attributes(ISAFFieldAttributeEnum.saEditable) = True
            End With
            .Add(f)
            f = fields.newField
            With f
                .Name = "L7T1R4"
                .FType = SAFDataType.FldTypeCurrency
                .Attributes(ISAFFieldAttributeEnum.saEditable) = True
            End With
            .Add(f)
            f = fields.newField
            With f
                .Name = "L7T1R4REF"
                .FType = SAFDataType.FldTypeCurrency
                .Attributes(ISAFFieldAttributeEnum.saEditable) = True
            End With
            .Add(f)
            f = fields.newField
            With f
                .Name = "L7T1R5"
                .FType = SAFDataType.FldTypeCurrency
                .Attributes(ISAFFieldAttributeEnum.saEditable) = True
            End With
            .Add(f)
            f = fields.newField
            With f
                .Name = "L7T1R5REF"
                .FType = SAFDataType.FldTypeCurrency
                .Attributes(ISAFFieldAttributeEnum.saEditable) = True
            End With
            .Add(f)
            f = fields.newField
            With f
                .Name = "L7T1R6"
                .FType = SAFDataType.FldTypeCurrency
                .Attributes(ISAFFieldAttributeEnum.saEditable) = True
            End With
            .Add(f)
            f = fields.newField
            With f
                .Name = "L7T1R6REF"
                .FType = SAFDataType.FldTypeCurrency
                .Attributes(ISAFFieldAttributeEnum.saEditable) = True
            End With
            .Add(f)
            f = fields.newField
            With f
                .Name = "L7T1R7"
                .FType = SAFDataType.FldTypeCurrency
                .Attributes(ISAFFieldAttributeEnum.saEditable) = True
            End With
            .Add(f)
            f = fields.newField
            With f
                .Name = "L7T1R7REF"
                .FType = SAFDataType.FldTypeCurrency
                .Attributes(ISAFFieldAttributeEnum.saEditable) = True
            End With
            .Add(f)
            f = fields.newField
            With f
                ' Table T5, rows 1 to 7 with REF partners, in the same pattern as T1.
                .Name = "L7T5R1"
                .FType = SAFDataType.FldTypeCurrency
                .Attributes(ISAFFieldAttributeEnum.saEditable) = True
            End With
            .Add(f)
            f = fields.newField
            With f
                .Name = "L7T5R1REF"
                .FType = SAFDataType.FldTypeCurrency
                .Attributes(ISAFFieldAttributeEnum.saEditable) = True
            End With
            .Add(f)
            f = fields.newField
            With f
                .Name = "L7T5R2"
                .FType = SAFDataType.FldTypeCurrency
                .Attributes(ISAFFieldAttributeEnum.saEditable) = True
            End With
            .Add(f)
            f = fields.newField
            With f
                .Name = "L7T5R2REF"
                .FType = SAFDataType.FldTypeCurrency
                .Attributes(ISAFFieldAttributeEnum.saEditable) = True
            End With
            .Add(f)
            f = fields.newField
            With f
                .Name = "L7T5R3"
                .FType = SAFDataType.FldTypeCurrency
                .Attributes(ISAFFieldAttributeEnum.saEditable) = True
            End With
            .Add(f)
            f = fields.newField
            With f
                .Name = "L7T5R3REF"
                .FType = SAFDataType.FldTypeCurrency
                .Attributes(ISAFFieldAttributeEnum.saEditable) = True
            End With
            .Add(f)
            f = fields.newField
            With f
                .Name = "L7T5R4"
                .FType = SAFDataType.FldTypeCurrency
                .Attributes(ISAFFieldAttributeEnum.saEditable) = True
            End With
            .Add(f)
            f = fields.newField
            With f
                .Name = "L7T5R4REF"
                .FType = SAFDataType.FldTypeCurrency
                .Attributes(ISAFFieldAttributeEnum.saEditable) = True
            End With
            .Add(f)
            f = fields.newField
            With f
                .Name = "L7T5R5"
                .FType = SAFDataType.FldTypeCurrency
                .Attributes(ISAFFieldAttributeEnum.saEditable) = True
            End With
            .Add(f)
            f = fields.newField
            With f
                .Name = "L7T5R5REF"
                .FType = SAFDataType.FldTypeCurrency
                .Attributes(ISAFFieldAttributeEnum.saEditable) = True
            End With
            .Add(f)
            f = fields.newField
            With f
                .Name = "L7T5R6"
                .FType = SAFDataType.FldTypeCurrency
                .Attributes(ISAFFieldAttributeEnum.saEditable) = True
            End With
            .Add(f)
            f = fields.newField
            With f
                .Name = "L7T5R6REF"
                .FType = SAFDataType.FldTypeCurrency
                .Attributes(ISAFFieldAttributeEnum.saEditable) = True
            End With
            .Add(f)
            f = fields.newField
            With f
                .Name = "L7T5R7"
                .FType = SAFDataType.FldTypeCurrency
                .Attributes(ISAFFieldAttributeEnum.saEditable) = True
            End With
            .Add(f)
            f = fields.newField
            With f
                .Name = "L7T5R7REF"
                .FType = SAFDataType.FldTypeCurrency
                .Attributes(ISAFFieldAttributeEnum.saEditable) = True
            End With
            .Add(f)
            f = fields.newField

            ' MONTHNUM and YEARNUM are the last two fields. Apart from SYS_FLAGS they are the only
            ' FldTypeInteger fields, unlike the Long L4R22MONTH and L4R22YEAR.
            With f
                .Name = "MONTHNUM"
                .FType = SAFDataType.FldTypeInteger
                .Attributes(ISAFFieldAttributeEnum.saEditable) = True
            End With
            .Add(f)
            f = fields.newField
            With f
                ' The year partner of MONTHNUM, with the same type and flags.
                .Name = "YEARNUM"
                .FType = SAFDataType.FldTypeInteger
                .Attributes(ISAFFieldAttributeEnum.saEditable) = True
            End With
            .Add(f)
            ' Set after the fields so the query is run against the structure defined above. The
            ' table name here and the SAFType name differ only in case.
            mData.Query = "SELECT * FROM WPTAXRETEXTRAS_09"

        End With

    End Sub

    ''' <summary>
    ''' A constant, readable at any time. Within this class, only AfterUpdate reads it.
    ''' </summary>
    Private ReadOnly Property ISAFObject_SAFType() As String Implements ISAFObject.SAFType
        Get
            ' This type name is also passed to CalculateRefFields in AfterUpdate. Changing it
            ' changes which type the recalculation works on.
            ISAFObject_SAFType = "WPTaxRetExtras_09"
        End Get
    End Property

    ''' <summary>
    ''' Returns mData's answer unchanged. This class adds no setup of its own here, because the
    ''' fields and the query were already set up when SAFConnect was assigned.
    ''' </summary>
    Private Function ISAFObject_Init() As Boolean Implements ISAFObject.Init

        ' Needs SAFConnect to be set first, because mData does not exist before that.
        ISAFObject_Init = mData.Init

    End Function

    ''' <summary>
    ''' Starts a new record in mData. ID is autoincrement, so its value does not come from this
    ''' wrapper.
    ''' </summary>
    Private Function ISAFObject_AddNew() As Boolean Implements ISAFObject.AddNew

        ' result only carries mData's answer to the return value. Nothing else is done with it.
        Dim result As Boolean

        ' Any exception from mData.AddNew reaches the caller directly, because there is no error
        ' handling here.
        result = mData.AddNew
        ISAFObject_AddNew = result

    End Function

    ''' <summary>
    ''' Only saves. A caller that wants the REF fields current must follow a successful Update with
    ''' Execute("AfterUpdate", , id), passing the saved record's ID.
    ''' </summary>
    Private Function ISAFObject_Update() As Boolean Implements ISAFObject.Update

        Dim result As Boolean

        ' Saves only. Reference fields are not recalculated here; that happens through
        ' Execute("AfterUpdate").
        result = mData.Update
        ' mData's Boolean is returned as it is. A False from mData is not turned into an error
        ' here.
        ISAFObject_Update = result

    End Function

    ''' <summary>
    ''' Discards pending edits in mData. This wrapper keeps no copy of field values of its own.
    ''' </summary>
    Private Function ISAFObject_CancelUpdate() As Boolean Implements ISAFObject.CancelUpdate

        ISAFObject_CancelUpdate = mData.CancelUpdate

    End Function

    ''' <summary>
    ''' Deletes through mData alone. No related record is handled in this method.
    ''' </summary>
    Private Function ISAFObject_Delete() As Boolean Implements ISAFObject.Delete

        ISAFObject_Delete = mData.Delete

    End Function

    ''' <summary>
    ''' off and start go to mData unchanged. start defaults to Nothing, as in the interface.
    ''' </summary>
    Private Function ISAFObject_Move(ByVal off As Integer, Optional ByVal start As Object = Nothing) As Boolean Implements ISAFObject.Move

        ISAFObject_Move = mData.Move(off, start)

    End Function

    ''' <summary>
    ''' FirstRec, LastRec, PrevRec and NextRec all move mData's cursor. BOF and EOF further down
    ''' report where that cursor ended up.
    ''' </summary>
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

    ''' <summary>
    ''' The count comes from mData. This wrapper keeps no record list of its own.
    ''' </summary>
    Private ReadOnly Property ISAFObject_Count() As Integer Implements ISAFObject.Count
        Get
            ISAFObject_Count = mData.Count
        End Get
    End Property

    ''' <summary>
    ''' All three flags are passed on as given. The interface defaults are MemberQuery True, Deep
    ''' False and LocalQuery False.
    ''' </summary>
    Private Function ISAFObject_Requery(Optional ByVal MemberQuery As Boolean = True, Optional ByVal Deep As Boolean = False, Optional ByVal LocalQuery As Boolean = False) As Boolean Implements ISAFObject.Requery

        ISAFObject_Requery = mData.Requery(MemberQuery, Deep, LocalQuery)

    End Function

    ''' <summary>
    ''' vFind goes to mData as it is, and the direction defaults to forward.
    ''' </summary>
    Private Function ISAFObject_Find(ByVal vFind As String, Optional ByVal direction As SAFFindDirectionEnum = SAFFindDirectionEnum.saForward) As Boolean Implements ISAFObject.Find

        ISAFObject_Find = mData.Find(vFind, direction)

    End Function

    ''' <summary>
    ''' Changes mData's structure without calling InitFields. A later SAFConnect assignment does not
    ''' rebuild the fields either, so a structure set here stays until the next ChangeStructure.
    ''' </summary>
    Private Function ISAFObject_ChangeStructure(ByVal newFields As ISAFFields) As Boolean Implements ISAFObject.ChangeStructure

        ISAFObject_ChangeStructure = mData.ChangeStructure(newFields)

    End Function

    ''' <summary>
    ''' A read-only pass-through of mData's link property.
    ''' </summary>
    Private ReadOnly Property ISAFObject_LinkProperty() As ISAFProperty Implements ISAFObject.LinkProperty
        Get
            ISAFObject_LinkProperty = mData.LinkProperty
        End Get
    End Property

    ''' <summary>
    ''' rows -1 is the interface default and, like start, fields and includeBookmarks, is passed on
    ''' unchanged.
    ''' </summary>
    Private Function ISAFObject_GetRows(Optional ByVal rows As Integer = -1, Optional ByVal start As Object = Nothing, Optional ByVal fields As Object = Nothing, Optional ByVal includeBookmarks As Boolean = True) As Object Implements ISAFObject.GetRows

        ISAFObject_GetRows = mData.GetRows(rows, start, fields, includeBookmarks)

    End Function

    ''' <summary>
    ''' Returns mData's collection, the same property InitFields read when it built the field list.
    ''' </summary>
    Private ReadOnly Property ISAFObject_Fields() As ISAFFields Implements ISAFObject.Fields
        Get
            ISAFObject_Fields = mData.Fields
        End Get
    End Property

    ''' <summary>
    ''' Goes through the Field setter, so dotted names and object values are handled the same way on
    ''' both routes.
    ''' </summary>
    Private Sub ISAFObject_let_Field(ByVal pIndex As String, ByVal pValue As Object) Implements ISAFObject.let_Field
        ' Example: let_Field("A.B", "X") takes the dotted branch of the setter below, exactly as
        ' Field("A.B") = "X" does.
        ISAFObject_Field(pIndex) = pValue
    End Sub

    ''' <summary>
    ''' The getter does no dotted-name handling, so "A.B" goes to mData.Field as one name. Only the
    ''' setter splits on the dot.
    ''' </summary>
    Private Property ISAFObject_Field(ByVal pIndex As String) As Object Implements ISAFObject.Field
        Get
            ISAFObject_Field = mData.Field(pIndex)
        End Get
        Set(ByVal Value As Object)
            ' Strings are reference types in .NET, so they are excluded here to send them down the
            ' value path. An object value is checked first, so it is assigned whole to mData even
            ' when the name contains a dot.
            If IsReference(Value) And Not TypeOf Value Is String Then
                ' An object is stored by property assignment, so mData receives the reference
                ' itself.
                mData.Field(pIndex) = Value
            ElseIf InStr(1, pIndex, ".") > 0 Then
                ' The flag is set on mData before the related object is written. It is not reset
                ' in this class.
                mData.let_Attributes(ISAFObjectAttributeEnum.saObjBoundSetField, True)
                ' Worked example: for "A.B", InStr gives 2, Left(pIndex, 1) is "A" and Mid(pIndex,
                ' 3) is "B". Only the first dot splits, so "A.B.C" writes "B.C" to the object held
                ' in A, and that object's own setter decides how to treat the rest.
                Dim pos As Integer = InStr(1, pIndex, ".")
                ' The field before the dot must hold an ISAFObject. Any other value makes this
                ' assignment fail.
                Dim obj As ISAFObject = mData.Field(Left(pIndex, pos - 1))
                ' The write goes through the related object's Field property, not through mData,
                ' so that object's own rules decide how Value is stored.
                obj.Field(Mid(pIndex, pos + 1)) = Value
            Else
                ' Plain values such as strings and numbers use let_Field instead of a property
                ' assignment.
                mData.let_Field(pIndex, Value)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Order, Filter and Query below all read and write mData directly. None of them is stored in
    ''' this wrapper.
    ''' </summary>
    Private Property ISAFObject_Order() As String Implements ISAFObject.Order
        Get
            ISAFObject_Order = mData.Order
        End Get
        Set(ByVal Value As String)
            mData.Order = Value
        End Set
    End Property

    ''' <summary>
    ''' AfterUpdate does not use or change this filter. It passes its own "ID=" string to
    ''' CalculateRefFields, so the record set's Filter stays as it was.
    ''' </summary>
    Private Property ISAFObject_Filter() As String Implements ISAFObject.Filter
        Get
            ISAFObject_Filter = mData.Filter
        End Get
        Set(ByVal Value As String)
            mData.Filter = Value
        End Set
    End Property

    ''' <summary>
    ''' Setting Query here replaces the SELECT that InitFields set. InitFields is not run again to
    ''' restore it.
    ''' </summary>
    Private Property ISAFObject_Query() As String Implements ISAFObject.Query
        Get
            ISAFObject_Query = mData.Query
        End Get
        Set(ByVal Value As String)
            mData.Query = Value
        End Set
    End Property

    ''' <summary>
    ''' BOF and EOF come straight from mData and reflect its cursor after the navigation calls
    ''' above.
    ''' </summary>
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

    ''' <summary>
    ''' Bookmark values pass both ways without conversion. Move and GetRows also take a start
    ''' object, which is forwarded to mData in the same way.
    ''' </summary>
    Private Property ISAFObject_Bookmark() As Object Implements ISAFObject.Bookmark
        Get
            ISAFObject_Bookmark = mData.Bookmark
        End Get
        Set(ByVal Value As Object)
            mData.Bookmark = Value
        End Set
    End Property

    ''' <summary>
    ''' Goes through the Attributes setter, so reference and value handling match both ways of
    ''' setting an attribute.
    ''' </summary>
    Private Sub ISAFObject_let_Attributes(ByVal pIndex As ISAFObjectAttributeEnum, ByVal pValue As Object) Implements ISAFObject.let_Attributes
        ' Example: let_Attributes(saObjMaxFilter, 5) still goes to mData, but reading
        ' saObjMaxFilter afterwards returns 3128 from the getter.
        ISAFObject_Attributes(pIndex) = pValue
    End Sub

    ''' <summary>
    ''' A few attributes are answered here with fixed values and everything else comes from mData.
    ''' Setting an attribute always goes to mData, so the fixed cases below keep returning their
    ''' fixed values whatever was set.
    ''' </summary>
    Private Property ISAFObject_Attributes(ByVal index As ISAFObjectAttributeEnum) As Object Implements ISAFObject.Attributes
        Get
            ' Only the saObjFieldsReference branch creates params, and only saObjRouteOnCache uses
            ' hArray.
            Dim params As ISAFParams
            Dim hArray As Object(,)

            ' The cases compare enum values, so Option Compare Text plays no part in which branch
            ' is taken.
            Select Case index
                ' ID is both the clustered key and the primary key for this type.
                Case ISAFObjectAttributeEnum.saObjFieldsReference

                    ' Needs mSAFConnect to be set in order to create the params.
                    params = mSAFConnect.Parent.newISAFParams
                    ' The value stored is a field name. It must match the Name given to the key
                    ' field in InitFields.
                    ParamsValue(params, "Clustered") = "ID"
                    ParamsValue(params, "Primary") = "ID"
                    ' New params are requested on every read of this attribute, so each caller
                    ' gets its own object back.
                    ISAFObject_Attributes = params

                Case ISAFObjectAttributeEnum.saObjRouteOnCache

                    ' VB array bounds are upper bounds, so (0, 2) gives one row of three columns:
                    ' a related type, its field holding this record's ID, and a False flag. Add a
                    ' row for each further related type, keeping the three-column layout.
                    hArray = New Object(0, 2) {}
                    ' The related type's name, sharing the "_09" suffix with this class's SAFType.
                    hArray(0, 0) = "WPTaxRetExtras2_09"
                    ' The column in the related type that holds this record's ID. Its name is this
                    ' table's name with an ID prefix.
                    hArray(0, 1) = "IDWPTAXRETEXTRAS_09"
                    hArray(0, 2) = False

                    ' A new array is built on each read, so changing the returned array does not
                    ' affect later reads.
                    ISAFObject_Attributes = hArray

                Case ISAFObjectAttributeEnum.saObjErrorDescription

                    ISAFObject_Attributes = mErrorDescription

                ' Records of this type are persistent. This does not depend on what mData reports.
                Case ISAFObjectAttributeEnum.saObjNonPersistent

                    ISAFObject_Attributes = False

                ' Fixed to False here. The IsValid property returns True.
                Case ISAFObjectAttributeEnum.saObjIsValid

                    ISAFObject_Attributes = False

                ' Worked example: reading saObjMaxFilter always gives 3128, even after a different
                ' value has been written through the setter.
                Case ISAFObjectAttributeEnum.saObjMaxFilter

                    ' A fixed limit answered here, not by mData.
                    ISAFObject_Attributes = 3128

                Case Else

                    ' Every attribute not listed above, including those written through
                    ' let_Attributes, is read back from mData.
                    ISAFObject_Attributes = mData.Attributes(index)

            End Select

        End Get
        Set(ByVal Value As Object)
            ' Same rule as the Field setter: strings go down the value path even though they are
            ' reference types.
            If IsReference(Value) And Not TypeOf Value Is String Then
                ' Objects are stored by reference assignment.
                mData.Attributes(index) = Value
            Else
                ' Strings and plain values use let_Attributes, the same call the Field setter's
                ' dotted branch makes for saObjBoundSetField.
                mData.let_Attributes(index, Value)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Tag is held by mData, not by this wrapper. Since mData is created only once, Tag survives a
    ''' later SAFConnect assignment.
    ''' </summary>
    Private Property ISAFObject_Tag() As Object Implements ISAFObject.Tag
        Get
            ISAFObject_Tag = mData.Tag
        End Get
        Set(ByVal Value As Object)
            mData.Tag = Value
        End Set
    End Property

    ''' <summary>
    ''' The first assignment creates mData, ties it to this wrapper and the connection, and builds
    ''' its fields. Any later assignment only replaces mSAFConnect. mData keeps the connection it
    ''' was given first, and its fields are not rebuilt.
    ''' </summary>
    Private Property ISAFObject_SAFConnect() As ISAFConnect Implements ISAFObject.SAFConnect
        Get
            ' Returns the latest connection assigned. After a second assignment, this may differ
            ' from the connection mData holds.
            ISAFObject_SAFConnect = mSAFConnect
        End Get
        Set(value As ISAFConnect)
            ' Stored before the Nothing check, so the GetISAFObjectImpl call below uses the
            ' connection just given.
            mSAFConnect = value
            ' Nothing in this class sets mData back to Nothing, so this branch, and with it
            ' InitFields, runs at most once per instance.
            If mData Is Nothing Then
                ' Must come before InitFields, which reads mData.Fields and sets mData.Query.
                mData = mSAFConnect.GetISAFObjectImpl
                ' mData's parent is this wrapper, so calls mData makes back on its parent reach
                ' this class's overrides.
                mData.Parent = Me
                ' mData gets the same connection as this wrapper at creation time. Later
                ' assignments are not passed on to it.
                mData.SAFConnect = mSAFConnect
                ' Runs last, once mData has its parent and connection.
                Call InitFields()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Only stored and returned. Nothing in this class reads mParent apart from this getter.
    ''' </summary>
    Private Property ISAFObject_Parent() As ISAFObject Implements ISAFObject.Parent
        Get
            ISAFObject_Parent = mParent
        End Get
        Set(value As ISAFObject)
            mParent = value
        End Set
    End Property
End Class
