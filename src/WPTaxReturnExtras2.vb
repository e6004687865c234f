' Wraps an inner ISAFObject and exposes it to COM as a single object type whose schema is fixed
' here: an integer key, a flags column, a long run of hidden money columns, two foreign keys and
' two link fields that resolve to related objects. Nothing works until SAFConnect is assigned.
' That first assignment creates the inner object, points its Parent back at this wrapper, hands it
' the same connection and builds the field list and query through InitFields. From then on almost
' every member forwards straight to that inner object. The exceptions are Execute, which builds
' default parameters; the Field setter, which walks dotted paths into linked objects; IsValid,
' which caches the error text; and the Attributes getter, which answers four keys itself.
Imports System.Runtime.InteropServices
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.ServFunctions

''' <summary>
''' COM clients create this class by its ProgId. Because ClassInterfaceType.None suppresses the
''' generated class interface, ISAFObject is the only default interface they see, so every member
''' they can call is one of the Implements members below, even though all of them are declared
''' Private.
''' </summary>
<ComVisible(True), _
ProgId("WPTaxReturnExtras2_NET.WPTaxReturnExtras2"), _
ClassInterface(ClassInterfaceType.None), _
ComDefaultInterface(GetType(ISAFObject))> _
Public Class WPTaxReturnExtras2
    Implements ISAFObject

    ''' <summary>
    ''' Holds the connection passed to the SAFConnect setter. Execute and the safETMember attribute
    ''' read its Parent to create fresh parameter objects, so both fail with a null reference until
    ''' SAFConnect has been set.
    ''' </summary>
    Private mSAFConnect As ISAFConnect 'Conection
    ''' <summary>
    ''' The inner object that stores the rows and does the real work. It stays Nothing until the
    ''' first SAFConnect assignment and is never replaced afterwards, so any member called before
    ''' then throws a NullReferenceException.
    ''' </summary>
    Private mData As ISAFObject 'Datos de la tabla
    ''' <summary>
    ''' Only stored and returned by the Parent property. It is never passed to mData, whose own
    ''' Parent is always this wrapper.
    ''' </summary>
    Private mParent As ISAFObject 'Parent
    ''' <summary>
    ''' Written only by IsValid when the inner object reports invalid, and read only by the
    ''' safETErrorDescription attribute. It starts empty, and a successful check does not clear it.
    ''' </summary>
    Private mErrorDescription As String = ""

    ''' <summary>
    ''' pID defaults to Nothing, which for an Integer is 0, so an explicit ID of 0 cannot be
    ''' requested. PARAMS is ByRef, so when the method creates the parameters the caller receives
    ''' that new object back. If the caller supplies PARAMS, pID is ignored completely.
    ''' </summary>
    Private Function EJECUTAR(ByVal NAME As String, _
                    Optional ByRef PARAMS As ISAFParams = Nothing, _
                    Optional ByVal pID As Integer = Nothing) As Object _
                    Implements ISAFObject.Execute
        If PARAMS Is Nothing Then
            ' New parameters come from the connection's Parent, so mSAFConnect must already be
            ' set. For example, Execute("X", Nothing, 7) produces a fresh parameter set holding ID
            ' = 7, while Execute("X") produces an empty one.
            PARAMS = mSAFConnect.Parent.newISAFParams()
            If pID <> 0 Then SAFServFunctions.ParamsValue(PARAMS, "ID", "1") = pID
        End If

        ' The only branch is Case Else, so every command name is forwarded unchanged to
        ' mData.Execute. A command handled by this class itself needs its own Case placed before
        ' Case Else.
        Select Case NAME
            Case Else
                EJECUTAR = mData.Execute(NAME, PARAMS)
        End Select
    End Function

    ''' <summary>
    ''' Rebuilds the inner object's schema from scratch and then sets its base query. Only the
    ''' SAFConnect setter calls it, and only once, right after mData is created. Field names used
    ''' elsewhere in this class, in the safETMember attribute and in the link properties, must match
    ''' the names defined here.
    ''' </summary>
    Private Sub InitFields()
        Dim V_FIELD As ISAFField
        With mData.Fields
            ' Clearing first means the collection ends up holding exactly the fields added below,
            ' whatever mData had before.
            .Clear()
            ' Every block follows the same steps: get a new field object, configure it inside the
            ' With, then Add it. V_FIELD is reused throughout, so skipping the newField call would
            ' reconfigure and re-add the previous field instead of creating a new one.
            V_FIELD = .newField
            With V_FIELD
                .Name = "ID"
                .FType = SAFDataType.saftInteger
                ' The key column cannot be updated or left null and is indexed by key. The
                ' safETMember attribute also names it as both the clustered and the primary key.
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.safIsntUpdate) = True
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.safIsntNull) = True
                .IndexType = IndexTypeEnum.safIndexByKey
            End With
            .Add(V_FIELD)
            V_FIELD = .newField
            With V_FIELD
                ' SYS_FLAGS is a non-null long and, unlike the money fields that follow, is not
                ' marked hidden.
                .Name = "SYS_FLAGS"
                .FType = SAFDataType.saftLong
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.safIsntNull) = True
            End With
            .Add(V_FIELD)
            V_FIELD = .newField
            With V_FIELD
                ' From here on, each money field gets the same two settings, the money type and
                ' the hidden attribute. A new column of this kind is added by copying one block
                ' and changing only its name.
                .Name = "INF1V5"
                .FType = SAFDataType.saftMoney
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.safHidden) = True
            End With
            .Add(V_FIELD)
            V_FIELD = .newField
            With V_FIELD
                .Name = "INF1V5_1"
                .FType = SAFDataType.saftMoney
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.safHidden) = True
            End With
            .Add(V_FIELD)
            V_FIELD = .newField
            With V_FIELD
                .Name = "L4R17"
                .FType = SAFDataType.saftMoney
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.safHidden) = True
            End With
            .Add(V_FIELD)
            V_FIELD = .newField
            With V_FIELD
                .Name = "L4R18"
                .FType = SAFDataType.saftMoney
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.safHidden) = True
            End With
            .Add(V_FIELD)
            V_FIELD = .newField
            With V_FIELD
                .Name = "L4R19"
                .FType = SAFDataType.saftMoney
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.safHidden) = True
            End With
            .Add(V_FIELD)
            V_FIELD = .newField
            With V_FIELD
                .Name = "L4R20"
                .FType = SAFDataType.saftMoney
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.safHidden) = True
            End With
            .Add(V_FIELD)
            V_FIELD = .newField
            With V_FIELD
                .Name = "L4R6"
                .FType = SAFDataType.saftMoney
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.safHidden) = True
            End With
            .Add(V_FIELD)
            V_FIELD = .newField
            With V_FIELD
                .Name = "L4R7"
                .FType = SAFDataType.saftMoney
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.safHidden) = True
            End With
            .Add(V_FIELD)
            V_FIELD = .newField
            With V_FIELD
                .Name = "L4R8"
                .FType = SAFDataType.saftMoney
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.safHidden) = True
            End With
            .Add(V_FIELD)
            V_FIELD = .newField
            With V_FIELD
                .Name = "L5R10"
                .FType = SAFDataType.saftMoney
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.safHidden) = True
            End With
            .Add(V_FIELD)
            V_FIELD = .newField
            With V_FIELD
                .Name = "L5R11"
                .FType = SAFDataType.saftMoney
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.safHidden) = True
            End With
            .Add(V_FIELD)
            V_FIELD = .newField
            With V_FIELD
                .Name = "L5R12"
                .FType = SAFDataType.saftMoney
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.safHidden) = True
            End With
            .Add(V_FIELD)
            V_FIELD = .newField
            With V_FIELD
                .Name = "L5R13"
                .FType = SAFDataType.saftMoney
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.safHidden) = True
            End With
            .Add(V_FIELD)
            V_FIELD = .newField
            With V_FIELD
                .Name = "L5R14"
                .FType = SAFDataType.saftMoney
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.safHidden) = True
            End With
            .Add(V_FIELD)
            V_FIELD = .newField
            With V_FIELD
                .Name = "L5R15"
                .FType = SAFDataType.saftMoney
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.safHidden) = True
            End With
            .Add(V_FIELD)
            V_FIELD = .newField
            With V_FIELD
                .Name = "L5R16"
                .FType = SAFDataType.saftMoney
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.safHidden) = True
            End With
            .Add(V_FIELD)
            V_FIELD = .newField
            With V_FIELD
                .Name = "L5R17"
                .FType = SAFDataType.saftMoney
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.safHidden) = True
            End With
            .Add(V_FIELD)
            V_FIELD = .newField
            With V_FIELD
                .Name = "L5R18"
                .FType = SAFDataType.saftMoney
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.safHidden) = True
            End With
            .Add(V_FIELD)
            V_FIELD = .newField
            With V_FIELD
                .Name = "L5R19"
                .FType = SAFDataType.saftMoney
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.safHidden) = True
            End With
            .Add(V_FIELD)
            V_FIELD = .newField
            With V_FIELD
                .Name = "L5R2"
                .FType = SAFDataType.saftMoney
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.safHidden) = True
            End With
            .Add(V_FIELD)
            V_FIELD = .newField
            With V_FIELD
                .Name = "L5R20"
                .FType = SAFDataType.saftMoney
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.safHidden) = True
            End With
            .Add(V_FIELD)
            V_FIELD = .newField
            With V_FIELD
                .Name = "L5R21"
                .FType = SAFDataType.saftMoney
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.safHidden) = True
            End With
            .Add(V_FIELD)
            V_FIELD = .newField
            With V_FIELD
                .Name = "L5R22"
                .FType = SAFDataType.saftMoney
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.safHidden) = True
            End With
            .Add(V_FIELD)
            V_FIELD = .newField
            With V_FIELD
                .Name = "L5R24"
                .FType = SAFDataType.saftMoney
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.safHidden) = True
            End With
            .Add(V_FIELD)
            V_FIELD = .newField
            With V_FIELD
                .Name = "L5R3"
                .FType = SAFDataType.saftMoney
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.safHidden) = True
            End With
            .Add(V_FIELD)
            V_FIELD = .newField
            With V_FIELD
                .Name = "L5R4"
                .FType = SAFDataType.saftMoney
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.safHidden) = True
            End With
            .Add(V_FIELD)
            V_FIELD = .newField
            With V_FIELD
                .Name = "L5R5"
                .FType = SAFDataType.saftMoney
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.safHidden) = True
            End With
            .Add(V_FIELD)
            V_FIELD = .newField
            With V_FIELD
                .Name = "L5R7"
                .FType = SAFDataType.saftMoney
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.safHidden) = True
            End With
            .Add(V_FIELD)
            V_FIELD = .newField
            With V_FIELD
                .Name = "L5R8"
                .FType = SAFDataType.saftMoney
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.safHidden) = True
            End With
            .Add(V_FIELD)
            V_FIELD = .newField
            With V_FIELD
                .Name = "L5R9"
                .FType = SAFDataType.saftMoney
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.safHidden) = True
            End With
            .Add(V_FIELD)
            V_FIELD = .newField
            With V_FIELD
                ' The L6 fields below keep the same pattern. Their names are used exactly as
                ' written, and any other code that reads a column by name must match these
                ' spellings.
                .Name = "L6R1"
                .FType = SAFDataType.saftMoney
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.safHidden) = True
            End With
            .Add(V_FIELD)
            V_FIELD = .newField
            With V_FIELD
                .Name = "L6R1_4"
                .FType = SAFDataType.saftMoney
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.safHidden) = True
            End With
            .Add(V_FIELD)
            V_FIELD = .newField
            With V_FIELD
                .Name = "L6R1_5"
                .FType = SAFDataType.saftMoney
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.safHidden) = True
            End With
            .Add(V_FIELD)
            V_FIELD = .newField
            With V_FIELD
                .Name = "L6R1_7"
                .FType = SAFDataType.saftMoney
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.safHidden) = True
            End With
            .Add(V_FIELD)
            V_FIELD = .newField
            With V_FIELD
                .Name = "L6R1_7_1"
                .FType = SAFDataType.saftMoney
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.safHidden) = True
            End With
            .Add(V_FIELD)
            V_FIELD = .newField
            With V_FIELD
                .Name = "L6R1_7_2"
                .FType = SAFDataType.saftMoney
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.safHidden) = True
            End With
            .Add(V_FIELD)
            V_FIELD = .newField
            With V_FIELD
                .Name = "L6R1_8"
                .FType = SAFDataType.saftMoney
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.safHidden) = True
            End With
            .Add(V_FIELD)
            V_FIELD = .newField
            With V_FIELD
                .Name = "L6R10"
                .FType = SAFDataType.saftMoney
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.safHidden) = True
            End With
            .Add(V_FIELD)
            V_FIELD = .newField
            With V_FIELD
                .Name = "L6R10_3"
                .FType = SAFDataType.saftMoney
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.safHidden) = True
            End With
            .Add(V_FIELD)
            V_FIELD = .newField
            With V_FIELD
                .Name = "L6R10_6"
                .FType = SAFDataType.saftMoney
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.safHidden) = True
            End With
            .Add(V_FIELD)
            V_FIELD = .newField
            With V_FIELD
                .Name = "L6R10_7"
                .FType = SAFDataType.saftMoney
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.safHidden) = True
            End With
            .Add(V_FIELD)
            V_FIELD = .newField
            With V_FIELD
                .Name = "L6R19"
                .FType = SAFDataType.saftMoney
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.safHidden) = True
            End With
            .Add(V_FIELD)
            V_FIELD = .newField
            With V_FIELD
                .Name = "L6R19_3"
                .FType = SAFDataType.saftMoney
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.safHidden) = True
            End With
            .Add(V_FIELD)
            V_FIELD = .newField
            With V_FIELD
                .Name = "L6R19_4"
                .FType = SAFDataType.saftMoney
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.safHidden) = True
            End With
            .Add(V_FIELD)
            V_FIELD = .newField
            With V_FIELD
                .Name = "L6R19_5"
                .FType = SAFDataType.saftMoney
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.safHidden) = True
            End With
            .Add(V_FIELD)
            V_FIELD = .newField
            With V_FIELD
                .Name = "L6R19_7"
                .FType = SAFDataType.saftMoney
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.safHidden) = True
            End With
            .Add(V_FIELD)
            V_FIELD = .newField
            With V_FIELD
                .Name = "L6R19_8"
                .FType = SAFDataType.saftMoney
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.safHidden) = True
            End With
            .Add(V_FIELD)
            V_FIELD = .newField
            With V_FIELD
                .Name = "L6R2"
                .FType = SAFDataType.saftMoney
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.safHidden) = True
            End With
            .Add(V_FIELD)
            V_FIELD = .newField
            With V_FIELD
                .Name = "L6R2_3"
                .FType = SAFDataType.saftMoney
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.safHidden) = True
            End With
            .Add(V_FIELD)
            V_FIELD = .newField
            With V_FIELD
                .Name = "L6R2_4"
                .FType = SAFDataType.saftMoney
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.safHidden) = True
            End With
            .Add(V_FIELD)
            V_FIELD = .newField
            With V_FIELD
                .Name = "L6R2_6"
                .FType = SAFDataType.saftMoney
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.safHidden) = True
            End With
            .Add(V_FIELD)
            V_FIELD = .newField
            With V_FIELD
                .Name = "L6R2_6_1"
                .FType = SAFDataType.saftMoney
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.safHidden) = True
            End With
            .Add(V_FIELD)
            V_FIELD = .newField
            With V_FIELD
                .Name = "L6R2_6_2"
                .FType = SAFDataType.saftMoney
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.safHidden) = True
            End With
            .Add(V_FIELD)
            V_FIELD = .newField
            With V_FIELD
                .Name = "L6R2_7"
                .FType = SAFDataType.saftMoney
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.safHidden) = True
            End With
            .Add(V_FIELD)
            V_FIELD = .newField
            With V_FIELD
                .Name = "L6R26"
                .FType = SAFDataType.saftMoney
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.safHidden) = True
            End With
            .Add(V_FIELD)
            V_FIELD = .newField
            With V_FIELD
                .Name = "L6R27"
                .FType = SAFDataType.saftMoney
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.safHidden) = True
            End With
            .Add(V_FIELD)
            V_FIELD = .newField
            With V_FIELD
                .Name = "L6R28"
                .FType = SAFDataType.saftMoney
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.safHidden) = True
            End With
            .Add(V_FIELD)
            V_FIELD = .newField
            With V_FIELD
                .Name = "L6R3"
                .FType = SAFDataType.saftMoney
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.safHidden) = True
            End With
            .Add(V_FIELD)
            V_FIELD = .newField
            With V_FIELD
                .Name = "L6R3_3"
                .FType = SAFDataType.saftMoney
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.safHidden) = True
            End With
            .Add(V_FIELD)
            V_FIELD = .newField
            With V_FIELD
                .Name = "L6R3_4"
                .FType = SAFDataType.saftMoney
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.safHidden) = True
            End With
            .Add(V_FIELD)
            V_FIELD = .newField
            With V_FIELD
                .Name = "L6R3_6"
                .FType = SAFDataType.saftMoney
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.safHidden) = True
            End With
            .Add(V_FIELD)
            V_FIELD = .newField
            With V_FIELD
                .Name = "L6R3_6_1"
                .FType = SAFDataType.saftMoney
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.safHidden) = True
            End With
            .Add(V_FIELD)
            V_FIELD = .newField
            With V_FIELD
                .Name = "L6R3_6_2"
                .FType = SAFDataType.saftMoney
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.safHidden) = True
            End With
            .Add(V_FIELD)
            V_FIELD = .newField
            With V_FIELD
                .Name = "L6R3_7"
                .FType = SAFDataType.saftMoney
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.safHidden) = True
            End With
            .Add(V_FIELD)
            V_FIELD = .newField
            With V_FIELD
                .Name = "L6R4"
                .FType = SAFDataType.saftMoney
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.safHidden) = True
            End With
            .Add(V_FIELD)
            V_FIELD = .newField
            With V_FIELD
                .Name = "L6R5"
                .FType = SAFDataType.saftMoney
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.safHidden) = True
            End With
            .Add(V_FIELD)
            V_FIELD = .newField
            With V_FIELD
                .Name = "L6R5_1"
                .FType = SAFDataType.saftMoney
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.safHidden) = True
            End With
            .Add(V_FIELD)
            V_FIELD = .newField
            With V_FIELD
                .Name = "L6R5_2"
                .FType = SAFDataType.saftMoney
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.safHidden) = True
            End With
            .Add(V_FIELD)
            V_FIELD = .newField
            With V_FIELD
                .Name = "L6R5_3"
                .FType = SAFDataType.saftMoney
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.safHidden) = True
            End With
            .Add(V_FIELD)
            V_FIELD = .newField
            With V_FIELD
                .Name = "L6R5_4"
                .FType = SAFDataType.saftMoney
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.safHidden) = True
            End With
            .Add(V_FIELD)
            V_FIELD = .newField
            With V_FIELD
                .Name = "L6R7"
                .FType = SAFDataType.saftMoney
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.safHidden) = True
            End With
            .Add(V_FIELD)
            V_FIELD = .newField
            With V_FIELD
                .Name = "L6R8"
                .FType = SAFDataType.saftMoney
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.safHidden) = True
            End With
            .Add(V_FIELD)
            V_FIELD = .newField
            With V_FIELD
                .Name = "L6R9"
                .FType = SAFDataType.saftMoney
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.safHidden) = True
            End With
            .Add(V_FIELD)
            V_FIELD = .newField
            With V_FIELD
                .Name = "L6T4V6"
                .FType = SAFDataType.saftMoney
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.safHidden) = True
            End With
            .Add(V_FIELD)
            V_FIELD = .newField
            With V_FIELD
                .Name = "L6T5V10"
                .FType = SAFDataType.saftMoney
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.safHidden) = True
            End With
            .Add(V_FIELD)
            V_FIELD = .newField
            With V_FIELD
                .Name = "L6T6_1V9"
                .FType = SAFDataType.saftMoney
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.safHidden) = True
            End With
            .Add(V_FIELD)
            V_FIELD = .newField
            With V_FIELD
                .Name = "L6T6_2V11"
                .FType = SAFDataType.saftMoney
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.safHidden) = True
            End With
            .Add(V_FIELD)
            V_FIELD = .newField
            With V_FIELD
                .Name = "L6T6V9"
                .FType = SAFDataType.saftMoney
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.safHidden) = True
            End With
            .Add(V_FIELD)
            V_FIELD = .newField
            With V_FIELD
                .Name = "L6T7V1"
                .FType = SAFDataType.saftMoney
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.safHidden) = True
            End With
            .Add(V_FIELD)
            V_FIELD = .newField
            With V_FIELD
                .Name = "L6T7V2"
                .FType = SAFDataType.saftMoney
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.safHidden) = True
            End With
            .Add(V_FIELD)
            V_FIELD = .newField
            With V_FIELD
                .Name = "L6T7V3"
                .FType = SAFDataType.saftMoney
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.safHidden) = True
            End With
            .Add(V_FIELD)
            V_FIELD = .newField
            With V_FIELD
                .Name = "L6T7V4"
                .FType = SAFDataType.saftMoney
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.safHidden) = True
            End With
            .Add(V_FIELD)
            V_FIELD = .newField
            With V_FIELD
                .Name = "L6T7V5"
                .FType = SAFDataType.saftMoney
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.safHidden) = True
            End With
            .Add(V_FIELD)
            V_FIELD = .newField
            With V_FIELD
                .Name = "L7K"
                .FType = SAFDataType.saftMoney
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.safHidden) = True
            End With
            .Add(V_FIELD)
            V_FIELD = .newField
            With V_FIELD
                .Name = "L7R10"
                .FType = SAFDataType.saftMoney
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.safHidden) = True
            End With
            .Add(V_FIELD)
            V_FIELD = .newField
            With V_FIELD
                .Name = "L7R10_1"
                .FType = SAFDataType.saftMoney
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.safHidden) = True
            End With
            .Add(V_FIELD)
            V_FIELD = .newField
            With V_FIELD
                .Name = "L7R11"
                .FType = SAFDataType.saftMoney
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.safHidden) = True
            End With
            .Add(V_FIELD)
            V_FIELD = .newField
            With V_FIELD
                .Name = "L7R11_1"
                .FType = SAFDataType.saftMoney
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.safHidden) = True
            End With
            .Add(V_FIELD)
            V_FIELD = .newField
            With V_FIELD
                .Name = "L7R14"
                .FType = SAFDataType.saftMoney
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.safHidden) = True
            End With
            .Add(V_FIELD)
            V_FIELD = .newField
            With V_FIELD
                .Name = "L7R15"
                .FType = SAFDataType.saftMoney
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.safHidden) = True
            End With
            .Add(V_FIELD)
            V_FIELD = .newField
            With V_FIELD
                .Name = "L7R2"
                .FType = SAFDataType.saftMoney
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.safHidden) = True
            End With
            .Add(V_FIELD)
            V_FIELD = .newField
            With V_FIELD
                .Name = "L7R3"
                .FType = SAFDataType.saftMoney
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.safHidden) = True
            End With
            .Add(V_FIELD)
            V_FIELD = .newField
            With V_FIELD
                .Name = "L7R5"
                .FType = SAFDataType.saftMoney
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.safHidden) = True
            End With
            .Add(V_FIELD)
            V_FIELD = .newField
            With V_FIELD
                .Name = "L7R6"
                .FType = SAFDataType.saftMoney
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.safHidden) = True
            End With
            .Add(V_FIELD)
            V_FIELD = .newField
            With V_FIELD
                .Name = "L7R8"
                .FType = SAFDataType.saftMoney
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.safHidden) = True
            End With
            .Add(V_FIELD)
            V_FIELD = .newField
            With V_FIELD
                .Name = "L7R9"
                .FType = SAFDataType.saftMoney
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.safHidden) = True
            End With
            .Add(V_FIELD)
            V_FIELD = .newField
            With V_FIELD
                .Name = "L7T1D1"
                .FType = SAFDataType.saftMoney
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.safHidden) = True
            End With
            .Add(V_FIELD)
            V_FIELD = .newField
            With V_FIELD
                .Name = "L7T1F1"
                .FType = SAFDataType.saftMoney
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.safHidden) = True
            End With
            .Add(V_FIELD)
            V_FIELD = .newField
            With V_FIELD
                .Name = "L7T1K1"
                .FType = SAFDataType.saftMoney
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.safHidden) = True
            End With
            .Add(V_FIELD)
            V_FIELD = .newField
            With V_FIELD
                .Name = "L7T1T"
                .FType = SAFDataType.saftMoney
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.safHidden) = True
            End With
            .Add(V_FIELD)
            V_FIELD = .newField
            With V_FIELD
                .Name = "L7T2AV11"
                .FType = SAFDataType.saftMoney
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.safHidden) = True
            End With
            .Add(V_FIELD)
            V_FIELD = .newField
            With V_FIELD
                .Name = "L7T2V9"
                .FType = SAFDataType.saftMoney
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.safHidden) = True
            End With
            .Add(V_FIELD)
            V_FIELD = .newField
            With V_FIELD
                .Name = "L7T3V9"
                .FType = SAFDataType.saftMoney
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.safHidden) = True
            End With
            .Add(V_FIELD)
            V_FIELD = .newField
            With V_FIELD
                .Name = "L7T4V6"
                .FType = SAFDataType.saftMoney
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.safHidden) = True
            End With
            .Add(V_FIELD)
            V_FIELD = .newField
            With V_FIELD
                .Name = "L8R1"
                .FType = SAFDataType.saftMoney
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.safHidden) = True
            End With
            .Add(V_FIELD)
            V_FIELD = .newField
            With V_FIELD
                .Name = "L8R3"
                .FType = SAFDataType.saftMoney
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.safHidden) = True
            End With
            .Add(V_FIELD)
            V_FIELD = .newField
            With V_FIELD
                .Name = "L8R4"
                .FType = SAFDataType.saftMoney
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.safHidden) = True
            End With
            .Add(V_FIELD)
            V_FIELD = .newField
            With V_FIELD
                .Name = "L8T1V11"
                .FType = SAFDataType.saftMoney
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.safHidden) = True
            End With
            .Add(V_FIELD)
            V_FIELD = .newField
            With V_FIELD
                ' The X-prefixed fields are also hidden money columns and differ from the others
                ' only in name.
                .Name = "XVAFMAKS"
                .FType = SAFDataType.saftMoney
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.safHidden) = True
            End With
            .Add(V_FIELD)
            V_FIELD = .newField
            With V_FIELD
                .Name = "XVASMAKS"
                .FType = SAFDataType.saftMoney
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.safHidden) = True
            End With
            .Add(V_FIELD)
            V_FIELD = .newField
            With V_FIELD
                .Name = "XVKMAKS"
                .FType = SAFDataType.saftMoney
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.safHidden) = True
            End With
            .Add(V_FIELD)
            V_FIELD = .newField
            With V_FIELD
                .Name = "XVPMAKS"
                .FType = SAFDataType.saftMoney
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.safHidden) = True
            End With
            .Add(V_FIELD)
            V_FIELD = .newField
            With V_FIELD
                .Name = "XVSMAKS"
                .FType = SAFDataType.saftMoney
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.safHidden) = True
            End With
            .Add(V_FIELD)
            V_FIELD = .newField
            With V_FIELD
                .Name = "XVTMAKS"
                .FType = SAFDataType.saftMoney
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.safHidden) = True
            End With
            .Add(V_FIELD)
            ' The two integer foreign keys are both non-null. Only IDWPTAXRETURN gets an index,
            ' and that index matches the I_WPTaxReturnExtras2_IDWPTAXRETURN entry reported by the
            ' safETMember attribute.
            V_FIELD = .newField
            With V_FIELD
                .Name = "IDWPTAXRETURNEXTRAS"
                .FType = SAFDataType.saftInteger
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.safIsntNull) = True
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.safIsForeignKey) = True
            End With
            .Add(V_FIELD)
            V_FIELD = .newField
            With V_FIELD
                .Name = "IDWPTAXRETURN"
                .FType = SAFDataType.saftInteger
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.safIsntNull) = True
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.safIsForeignKey) = True
                .IndexType = IndexTypeEnum.safIndexByName
            End With
            .Add(V_FIELD)
            V_FIELD = .newField
            With V_FIELD
                ' The link field has the saftUser type and is bound to objects of type
                ' WPTAXRETURNEXTRAS through the query "ID=<?>". Its link property pairs the name
                ' ID with the value IDWPTAXRETURNEXTRAS, which is the foreign-key column defined
                ' just above, so renaming that column requires changing this value too.
                .Name = "WPTAXRETURNEXTRAS"
                .FType = SAFDataType.saftUser
                .LinkObject = "WPTAXRETURNEXTRAS"
                .LinkAttributes = LinkAttributeEnum.saflByRef
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDWPTAXRETURNEXTRAS"
                End With
            End With
            .Add(V_FIELD)
            V_FIELD = .newField
            With V_FIELD
                ' Same link pattern as the previous field, targeting WPTAXRETURN through the
                ' IDWPTAXRETURN column. A dotted name such as "WPTAXRETURN.ID" passed to the Field
                ' setter goes through this field.
                .Name = "WPTAXRETURN"
                .FType = SAFDataType.saftUser
                .LinkObject = "WPTAXRETURN"
                .LinkAttributes = LinkAttributeEnum.saflByRef
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDWPTAXRETURN"
                End With
            End With
            .Add(V_FIELD)
        End With
        ' The query is set only after the field list is complete and selects every column of
        ' WPTAXRETURNEXTRAS2. A caller can replace it later through the Query property.
        mData.Query = "SELECT * FROM WPTAXRETURNEXTRAS2"
    End Sub

#Region " Implementacion de la interface ISAFObject "
    ''' <summary>
    ''' Returns a constant type name that matches the class name and the last part of the ProgId,
    ''' whatever data mData holds.
    ''' </summary>
    Private ReadOnly Property SAFTYPE() As String Implements ISAFObject.SAFType
        Get
            Return "WPTaxReturnExtras2"
        End Get
    End Property

    ''' <summary>
    ''' Forwards to the inner object, which must already exist, meaning SAFConnect has been set. No
    ''' local state is touched.
    ''' </summary>
    Private Function INIT() As Boolean Implements ISAFObject.Init
        INIT = mData.Init()
    End Function

    ''' <summary>
    ''' Forwards directly. Note that the safETIsNew attribute read through this wrapper reports
    ''' False even after a successful AddNew, because the Attributes getter answers that key itself.
    ''' </summary>
    Private Function ADDNEW() As Boolean Implements ISAFObject.AddNew
        ADDNEW = mData.AddNew()
    End Function

    ''' <summary>
    ''' Forwards directly. The inner object performs any write using the fields and query defined in
    ''' InitFields.
    ''' </summary>
    Private Function UPDATE() As Boolean Implements ISAFObject.Update
        UPDATE = mData.Update()
    End Function

    ''' <summary>
    ''' Implements CancelUpdate. Like the other record operations it simply forwards to mData.
    ''' </summary>
    Private Function CancelUpdateImpl() As Boolean Implements ISAFObject.CancelUpdate
        CancelUpdateImpl = mData.CancelUpdate()
    End Function

    ''' <summary>
    ''' Deletes through the inner object. No cleanup of mErrorDescription or of the linked objects
    ''' happens at this level.
    ''' </summary>
    Private Function DELETE() As Boolean Implements ISAFObject.Delete
        DELETE = mData.Delete()
    End Function

    ''' <summary>
    ''' Both arguments are passed through unchanged, including a start left as Nothing, so their
    ''' meaning is entirely defined by mData.Move.
    ''' </summary>
    Private Function MOVE(ByVal off As Integer, Optional ByVal start As Object = Nothing) As Boolean _
    Implements ISAFObject.Move
        MOVE = mData.Move(off, start)
    End Function

    ''' <summary>
    ''' The four navigation methods below each forward to the matching inner call. The BOF and EOF
    ''' properties report the resulting position from mData.
    ''' </summary>
    Private Function FIRSTREC() As Boolean Implements ISAFObject.FirstRec
        FIRSTREC = mData.FirstRec()
    End Function

    ''' <summary>
    ''' Forwards to mData.LastRec and returns its result unchanged.
    ''' </summary>
    Private Function LastRecImpl() As Boolean Implements ISAFObject.LastRec
        LastRecImpl = mData.LastRec()
    End Function

    ''' <summary>
    ''' Forwards to mData.PrevRec and returns its result unchanged.
    ''' </summary>
    Private Function PrevRecImpl() As Boolean Implements ISAFObject.PrevRec
        PrevRecImpl = mData.PrevRec()
    End Function

    ''' <summary>
    ''' Forwards to mData.NextRec and returns its result unchanged.
    ''' </summary>
    Private Function NextRecImpl() As Boolean Implements ISAFObject.NextRec
        NextRecImpl = mData.NextRec()
    End Function

    ''' <summary>
    ''' Record count as reported by the inner object.
    ''' </summary>
    Private ReadOnly Property Count() As Integer Implements ISAFObject.Count
        Get
            Count = mData.Count
        End Get
    End Property

    ''' <summary>
    ''' These defaults (memberQuery True, deep False, localQuery False) are what a COM caller gets
    ''' when it omits the arguments, because they are passed on to mData as given.
    ''' </summary>
    Private Function REQUERY(Optional ByVal memberQuery As Boolean = True, Optional ByVal deep As Boolean = False, Optional ByVal localQuery As Boolean = False) As Boolean Implements ISAFObject.Requery
        REQUERY = mData.Requery(memberQuery, deep, localQuery)
    End Function

    ''' <summary>
    ''' If the caller omits direction, the search starts from the first record before the criteria
    ''' string is handed to mData unchanged.
    ''' </summary>
    Private Function FIND(ByVal vFind As String, Optional ByVal direction As SAFFindDirectionEnum = SAFFindDirectionEnum.safFindFromFirst) As Boolean Implements ISAFObject.Find
        FIND = mData.Find(vFind, direction)
    End Function

    ''' <summary>
    ''' Changes the structure through mData only. InitFields is not run again, so the schema set
    ''' here stays until another ChangeStructure call.
    ''' </summary>
    Private Function CHANGESTRUCTURE(ByVal newFields As ISAFFields) As Boolean Implements ISAFObject.ChangeStructure
        CHANGESTRUCTURE = mData.ChangeStructure(newFields)
    End Function

    ''' <summary>
    ''' Exposes the inner object's link property. This wrapper keeps no separate one.
    ''' </summary>
    Private ReadOnly Property LinkProperty() As ISAFProperty Implements ISAFObject.LinkProperty
        Get
            LinkProperty = mData.LinkProperty
        End Get
    End Property

    ''' <summary>
    ''' The defaults, rows -1 and includeBookmarks True, apply to COM callers that omit them, and
    ''' all four arguments are passed to mData unchanged.
    ''' </summary>
    Private Function GetRowsImpl(Optional ByVal rows As Integer = -1, _
                    Optional ByVal start As Object = Nothing, _
                    Optional ByVal fields As Object = Nothing, _
                    Optional ByVal includeBookmarks As Boolean = True) As Object Implements ISAFObject.GetRows
        GetRowsImpl = mData.GetRows(rows, start, fields, includeBookmarks)
    End Function

    ''' <summary>
    ''' Returns the inner object's field collection, the one InitFields filled.
    ''' </summary>
    Private ReadOnly Property Fields() As ISAFFields Implements ISAFObject.Fields
        Get
            Fields = mData.Fields
        End Get
    End Property

    ''' <summary>
    ''' Routes through the Field setter so that dotted paths and object values get the same handling
    ''' as a property assignment.
    ''' </summary>
    Private Sub let_Field(ByVal pIndex As String, ByVal pValue As Object) Implements ISAFObject.let_Field
        [Field](pIndex) = pValue
    End Sub

    ''' <summary>
    ''' Reading passes the whole index string to mData, so the dotted-path walk exists only in the
    ''' setter.
    ''' </summary>
    Private Property [Field](ByVal pIndex As String) As Object Implements ISAFObject.Field
        Get
            [Field] = mData.Field(pIndex)
        End Get
        Set(ByVal value As Object)
            ' IsReference is True for objects but also for strings, so strings are excluded
            ' explicitly. Only non-string objects take this branch, and they are assigned to
            ' mData's Field property whole, without any dot handling.
            If IsReference(value) AndAlso Not TypeOf value Is String Then
                mData.Field(pIndex) = value
            Else
                ' A dotted name such as "WPTAXRETURN.ID" writes into a linked object. InStr
                ' returns 12 for the dot, so Left takes the 11 characters "WPTAXRETURN" and Mid
                ' from position 13 gives "ID". Only the first dot splits the name, and the
                ' remainder, including any further dots, goes to the linked object's own Field.
                If InStr(1, pIndex, ".") > 0 Then
                    Dim pos As Integer
                    ' This attribute is set to True on mData before the linked field is read, and
                    ' it is left set afterwards.
                    mData.let_Attributes(ISAFObjectAttributeEnum.safETGetFields, True)
                    pos = InStr(1, pIndex, ".")
                    ' The part before the dot must name a field holding an ISAFObject, such as one
                    ' of the two link fields. If it names a plain column, CType throws an
                    ' InvalidCastException. If it yields Nothing, the Field call fails with a
                    ' NullReferenceException.
                    With CType(mData.Field(Left(pIndex, pos - 1)), ISAFObject)
                        .Field(Mid(pIndex, pos + 1)) = value
                    End With
                Else
                    ' Scalar values without a dot go through let_Field on the inner object.
                    mData.let_Field(pIndex, value)
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' Sort order is held by mData only, so reading it back returns whatever the inner object
    ''' currently reports.
    ''' </summary>
    Private Property ORDER() As String Implements ISAFObject.Order
        Get
            ORDER = mData.Order
        End Get
        Set(ByVal value As String)
            mData.Order = value
        End Set
    End Property

    ''' <summary>
    ''' Filter text is stored and applied by mData.
    ''' </summary>
    Private Property FILTER() As String Implements ISAFObject.Filter
        Get
            FILTER = mData.Filter
        End Get
        Set(ByVal value As String)
            mData.Filter = value
        End Set
    End Property

    ''' <summary>
    ''' Setting this replaces the SELECT that InitFields assigned, so a caller can narrow the rows
    ''' while keeping the same field list.
    ''' </summary>
    Private Property QUERY() As String Implements ISAFObject.Query
        Get
            QUERY = mData.Query
        End Get
        Set(ByVal value As String)
            mData.Query = value
        End Set
    End Property

    ''' <summary>
    ''' BOF comes straight from mData.
    ''' </summary>
    Private ReadOnly Property BOF() As Boolean Implements ISAFObject.BOF
        Get
            BOF = mData.BOF
        End Get
    End Property

    ''' <summary>
    ''' EOF comes straight from mData.
    ''' </summary>
    Private ReadOnly Property EOF() As Boolean Implements ISAFObject.EOF
        Get
            EOF = mData.EOF
        End Get
    End Property

    ''' <summary>
    ''' In every path the result equals mData.IsValid. The only side effect is that a failure copies
    ''' the inner object's error text into mErrorDescription, where the safETErrorDescription
    ''' attribute reads it. A message from an earlier failure stays until the next failure
    ''' overwrites it.
    ''' </summary>
    Private ReadOnly Property IsValid() As Boolean Implements ISAFObject.IsValid
        Get
            IsValid = mData.IsValid
            If Not IsValid Then
                mErrorDescription = mData.Attributes(ISAFObjectAttributeEnum.safETErrorDescription)
                Exit Property
            End If
            ' An invalid result has already exited above, so reaching this point with EOF set
            ' returns True, the same value IsValid already holds.
            If mData.EOF Then
                IsValid = True
                Exit Property
            End If
        End Get
    End Property

    ''' <summary>
    ''' Bookmark values are produced and interpreted by mData. This wrapper passes them through in
    ''' both directions.
    ''' </summary>
    Private Property Bookmark() As Object Implements ISAFObject.Bookmark
        Get
            Bookmark = mData.Bookmark
        End Get
        Set(ByVal value As Object)
            mData.Bookmark = value
        End Set
    End Property

    ''' <summary>
    ''' Routes through the Attributes setter so that object and scalar values are dispatched the
    ''' same way as a property assignment.
    ''' </summary>
    Private Sub let_Attributes(ByVal pIndex As ISAFObjectAttributeEnum, ByVal pValue As Object) Implements ISAFObject.let_Attributes
        Attributes(pIndex) = pValue
    End Sub

    ''' <summary>
    ''' The getter answers four keys locally and forwards every other key to mData.
    ''' </summary>
    Private Property Attributes(ByVal pIndex As ISAFObjectAttributeEnum) As Object Implements ISAFObject.Attributes
        Get
            Dim P1 As ISAFParams
            Select Case pIndex
                ' Each read builds a new parameter set describing indexing. ID is named as both
                ' the clustered and the primary key, and an entry named
                ' I_WPTaxReturnExtras2_IDWPTAXRETURN lists IDWPTAXRETURN as its Field_1. These
                ' names mirror the key and index settings in InitFields, so renaming one of those
                ' fields means updating this entry as well.
                Case ISAFObjectAttributeEnum.safETMember
                    P1 = mSAFConnect.Parent.newISAFParams
                    SAFServFunctions.ParamsValue(P1, "Clustered") = "ID"
                    SAFServFunctions.ParamsValue(P1, "Primary") = "ID"
                    SAFServFunctions.ParamsValue(P1, "I_WPTaxReturnExtras2_IDWPTAXRETURN", "Field_1") = "IDWPTAXRETURN"
                    Return P1
                ' Returns the text cached by IsValid, or an empty string if no check has failed
                ' yet. It is not read live from mData.
                Case ISAFObjectAttributeEnum.safETErrorDescription
                    Return mErrorDescription
                ' safETInEdit and safETIsNew always read False through this wrapper, whatever
                ' state the inner object is in.
                Case ISAFObjectAttributeEnum.safETInEdit
                    Return False
                Case ISAFObjectAttributeEnum.safETIsNew
                    Return False
                ' Any other key is answered by the inner object.
                Case Else
                    Return mData.Attributes(pIndex)
            End Select
        End Get
        Set(ByVal value As Object)
            ' Uses the same object-versus-scalar split as the Field setter. Every assignment goes
            ' to mData, including keys the getter answers locally, so setting
            ' safETErrorDescription here does not change what the getter returns.
            If IsReference(value) AndAlso Not TypeOf value Is String Then
                mData.Attributes(pIndex) = value
            Else
                mData.let_Attributes(pIndex, value)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Tag lives on the inner object, so it is lost if that object is ever replaced. Within this
    ''' class that never happens.
    ''' </summary>
    Private Property Tag() As Object Implements ISAFObject.Tag
        Get
            Tag = mData.Tag
        End Get
        Set(ByVal value As Object)
            mData.Tag = value
        End Set
    End Property

    ''' <summary>
    ''' The connection is always stored, but the inner object is created only on the first
    ''' assignment. A later assignment changes the connection that Execute and Attributes use for
    ''' new parameters, while mData stays bound to the first one. Assigning Nothing the first time
    ''' throws when GetISAFObjectImpl is called.
    ''' </summary>
    Private Property SAFConnect() As ISAFConnect Implements ISAFObject.SAFConnect
        Get
            SAFConnect = mSAFConnect
        End Get
        Set(ByVal value As ISAFConnect)
            mSAFConnect = value
            If mData Is Nothing Then
                ' The inner object's Parent is set to this wrapper and it is given the same
                ' connection before InitFields runs, so the schema is built on an object that is
                ' already fully wired.
                mData = mSAFConnect.GetISAFObjectImpl()
                mData.Parent = Me
                mData.SAFConnect = mSAFConnect
                InitFields()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Stores and returns the caller-supplied parent only. It does not affect mData, whose Parent
    ''' remains this wrapper.
    ''' </summary>
    Private Property Parent() As ISAFObject Implements ISAFObject.Parent
        Get
            Return mParent
        End Get
        Set(ByVal value As ISAFObject)
            mParent = value
        End Set
    End Property


#End Region

End Class
