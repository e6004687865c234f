' Exposes the WPSTATEMENTROW table to COM clients as an ISAFObject by wrapping a generic inner
' object that the connection supplies, and forwards nearly every member to it. Setting SAFConnect
' must come first. That call creates the inner object, makes this wrapper its parent and runs
' InitFields, which declares the columns, the link fields to related objects and the base SELECT
' query. Until then, any member that forwards to the inner object dereferences an unset reference.
' The wrapper adds behaviour in only a few places: Execute builds a parameter set when none is
' given, the Field setter resolves dotted paths into linked objects, IsValid keeps the inner error
' text, and the Attributes getter supplies index definitions and reports that rows can be neither
' deleted nor appended. Navigation, editing, filtering and bookmarks pass straight through, so the
' inner object holds all record state.
Imports System.Runtime.InteropServices
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.ServFunctions
'Class WPStatementRow_NET.WPStatementRow
<ProgId("WPStatementRow_NET.WPStatementRow"), ClassInterface(ClassInterfaceType.None), ComDefaultInterface(GetType(ISAFObject)), ComVisible(True)> Public Class WPStatementRow
    Implements ISAFObject
    ''' <summary>
    ''' Connection assigned through SAFConnect. Its Parent supplies new parameter sets for Execute
    ''' and the Attributes getter, and on the first assignment it also produces the inner object.
    ''' </summary>
    Private mSAFConnect As ISAFConnect
    ''' <summary>
    ''' Inner generic object holding the field layout, query, cursor position and record data. It
    ''' stays Nothing until SAFConnect is first set, so every forwarding member fails before that.
    ''' </summary>
    Private mData As ISAFObject
    ''' <summary>
    ''' Parent reported to callers. It is only stored and returned here and is separate from the
    ''' inner object's parent, which is set to this wrapper.
    ''' </summary>
    Private mParent As ISAFObject
    ''' <summary>
    ''' Last error text copied from the inner object by IsValid and returned for the
    ''' SAFErrorDescription attribute. A later successful validation does not reset it, so it keeps
    ''' the most recent failure.
    ''' </summary>
    Private mErrorDescription As String = ""

    ''' <summary>
    ''' Runs a named command by handing it and its parameter set to the inner object's Execute and
    ''' returning that result. Because params is ByRef, a set created here is handed back to the
    ''' caller along with the result.
    ''' </summary>
    Private Function ISAFObject_Execute(ByVal name As String, Optional ByRef params As ISAFParams = Nothing, Optional ByVal pID As Integer = 0) As Object Implements ISAFObject.Execute
        ' pID is applied only when the caller passes no parameters. If a parameter set is given,
        ' pID is ignored even when it is non-zero.
        If params Is Nothing Then
            ' The new set comes from the connection's parent, so SAFConnect must already be set or
            ' this line fails.
            params = mSAFConnect.Parent.newISAFParams()
            ' A zero pID adds nothing, so the new set stays empty. For pID 42, the value 42 is
            ' stored under the ID entry keyed with "1".
            If (pID <> 0) Then ParamsValue(params, "ID", "1") = pID
        End If

        ' Only Case Else exists, so no command name is handled here. Any case added above it would
        ' run instead of the forwarding for that name.
        Select Case name
            Case Else
                Return mData.Execute(name, params)
        End Select

    End Function
    ''' <summary>
    ''' Declares the whole column layout on the inner object and then its base query. It runs only
    ''' from the SAFConnect setter, after the inner object exists. It follows one pattern per
    ''' column: newField, settings inside With, then Add. Plain and key columns come first and link
    ''' fields last.
    ''' </summary>
    Private Sub InitFields()
        'Inicializálás

        Dim Field As ISAFField

        With mData.Fields
            ' Clearing first means the inner field list ends up holding exactly the columns added
            ' below, in this order, rather than appending to whatever it had.
            .Clear()

            ' ID is both primary key and foreign key and carries the primary index. The Attributes
            ' getter names the same column as Clustered and Primary, so a change here needs the
            ' matching change there.
            Field = .newField
            With Field
                .Name = "ID"
                .FType = SAFDataType.SAFInteger
                .Attributes(ISAFFieldAttributeEnum.SAFPKey) = True
                .Attributes(ISAFFieldAttributeEnum.SAFFKey) = True
                .IndexType = IndexTypeEnum.Primary
            End With
            ' Field is reused for the next newField, so each column must be fully configured
            ' before Add. Only then is the variable pointed at a new field.
            .Add(Field)

            ' SYS_FLAGS is binary and flagged as a foreign key, but it is neither marked editable
            ' nor nullable.
            Field = .newField
            With Field
                .Name = "SYS_FLAGS"
                .FType = SAFDataType.SAFBinary
                .Attributes(ISAFFieldAttributeEnum.SAFFKey) = True

            End With
            .Add(Field)

            ' The three currency amounts and the three counts after them are the only columns
            ' marked SAFEditable. DAYCOUNT is typed SAFInteger, while HOURCOUNT and QUANTITY are
            ' SAFNumeric.
            Field = .newField
            With Field
                .Name = "AMOUNT"
                .FType = SAFDataType.SAFCurrency
                .Attributes(ISAFFieldAttributeEnum.SAFEditable) = True

            End With
            .Add(Field)

            Field = .newField
            With Field
                .Name = "AMOUNTBASE"
                .FType = SAFDataType.SAFCurrency
                .Attributes(ISAFFieldAttributeEnum.SAFEditable) = True

            End With
            .Add(Field)

            Field = .newField
            With Field
                .Name = "AMOUNTREF"
                .FType = SAFDataType.SAFCurrency
                .Attributes(ISAFFieldAttributeEnum.SAFEditable) = True

            End With
            .Add(Field)

            Field = .newField
            With Field
                .Name = "DAYCOUNT"
                .FType = SAFDataType.SAFInteger
                .Attributes(ISAFFieldAttributeEnum.SAFEditable) = True

            End With
            .Add(Field)

            Field = .newField
            With Field
                .Name = "HOURCOUNT"
                .FType = SAFDataType.SAFNumeric
                .Attributes(ISAFFieldAttributeEnum.SAFEditable) = True

            End With
            .Add(Field)

            Field = .newField
            With Field
                .Name = "QUANTITY"
                .FType = SAFDataType.SAFNumeric
                .Attributes(ISAFFieldAttributeEnum.SAFEditable) = True

            End With
            .Add(Field)

            ' From here on, each ID-prefixed column is a nullable integer foreign key, so a row
            ' may lack any of these references. The columns given a secondary index are exactly
            ' the ten listed under SAFParams in the Attributes getter. Adding or removing an index
            ' here needs the matching entry there.
            Field = .newField
            With Field
                .Name = "IDWQSTATEMENTROW"
                .FType = SAFDataType.SAFInteger
                .Attributes(ISAFFieldAttributeEnum.SAFFKey) = True
                .Attributes(ISAFFieldAttributeEnum.SAFNullable) = True
                .IndexType = IndexTypeEnum.Secondary
            End With
            .Add(Field)

            Field = .newField
            With Field
                .Name = "IDWPSTATMAMOUNT"
                .FType = SAFDataType.SAFInteger
                .Attributes(ISAFFieldAttributeEnum.SAFFKey) = True
                .Attributes(ISAFFieldAttributeEnum.SAFNullable) = True
                .IndexType = IndexTypeEnum.Secondary
            End With
            .Add(Field)

            ' The five GA and five GB register keys carry no index of their own, unlike the keys
            ' above and several below.
            Field = .newField
            With Field
                .Name = "IDGAREGISTER1"
                .FType = SAFDataType.SAFInteger
                .Attributes(ISAFFieldAttributeEnum.SAFFKey) = True
                .Attributes(ISAFFieldAttributeEnum.SAFNullable) = True

            End With
            .Add(Field)

            Field = .newField
            With Field
                .Name = "IDGAREGISTER2"
                .FType = SAFDataType.SAFInteger
                .Attributes(ISAFFieldAttributeEnum.SAFFKey) = True
                .Attributes(ISAFFieldAttributeEnum.SAFNullable) = True

            End With
            .Add(Field)

            Field = .newField
            With Field
                .Name = "IDGAREGISTER3"
                .FType = SAFDataType.SAFInteger
                .Attributes(ISAFFieldAttributeEnum.SAFFKey) = True
                .Attributes(ISAFFieldAttributeEnum.SAFNullable) = True

            End With
            .Add(Field)

            Field = .newField
            With Field
                .Name = "IDGAREGISTER4"
                .FType = SAFDataType.SAFInteger
                .Attributes(ISAFFieldAttributeEnum.SAFFKey) = True
                .Attributes(ISAFFieldAttributeEnum.SAFNullable) = True

            End With
            .Add(Field)

            Field = .newField
            With Field
                .Name = "IDGAREGISTER5"
                .FType = SAFDataType.SAFInteger
                .Attributes(ISAFFieldAttributeEnum.SAFFKey) = True
                .Attributes(ISAFFieldAttributeEnum.SAFNullable) = True

            End With
            .Add(Field)

            Field = .newField
            With Field
                .Name = "IDGBREGISTER1"
                .FType = SAFDataType.SAFInteger
                .Attributes(ISAFFieldAttributeEnum.SAFFKey) = True
                .Attributes(ISAFFieldAttributeEnum.SAFNullable) = True

            End With
            .Add(Field)

            Field = .newField
            With Field
                .Name = "IDGBREGISTER2"
                .FType = SAFDataType.SAFInteger
                .Attributes(ISAFFieldAttributeEnum.SAFFKey) = True
                .Attributes(ISAFFieldAttributeEnum.SAFNullable) = True

            End With
            .Add(Field)

            Field = .newField
            With Field
                .Name = "IDGBREGISTER3"
                .FType = SAFDataType.SAFInteger
                .Attributes(ISAFFieldAttributeEnum.SAFFKey) = True
                .Attributes(ISAFFieldAttributeEnum.SAFNullable) = True

            End With
            .Add(Field)

            Field = .newField
            With Field
                .Name = "IDGBREGISTER4"
                .FType = SAFDataType.SAFInteger
                .Attributes(ISAFFieldAttributeEnum.SAFFKey) = True
                .Attributes(ISAFFieldAttributeEnum.SAFNullable) = True

            End With
            .Add(Field)

            Field = .newField
            With Field
                .Name = "IDGBREGISTER5"
                .FType = SAFDataType.SAFInteger
                .Attributes(ISAFFieldAttributeEnum.SAFFKey) = True
                .Attributes(ISAFFieldAttributeEnum.SAFNullable) = True

            End With
            .Add(Field)

            Field = .newField
            With Field
                .Name = "IDSAFUSER"
                .FType = SAFDataType.SAFInteger
                .Attributes(ISAFFieldAttributeEnum.SAFFKey) = True
                .Attributes(ISAFFieldAttributeEnum.SAFNullable) = True

            End With
            .Add(Field)

            Field = .newField
            With Field
                .Name = "IDWRPERSON"
                .FType = SAFDataType.SAFInteger
                .Attributes(ISAFFieldAttributeEnum.SAFFKey) = True
                .Attributes(ISAFFieldAttributeEnum.SAFNullable) = True
                .IndexType = IndexTypeEnum.Secondary
            End With
            .Add(Field)

            ' IDWORKER feeds the WORKER link further down, which targets EREMPLOYEE rather than an
            ' object of its own name.
            Field = .newField
            With Field
                .Name = "IDWORKER"
                .FType = SAFDataType.SAFInteger
                .Attributes(ISAFFieldAttributeEnum.SAFFKey) = True
                .Attributes(ISAFFieldAttributeEnum.SAFNullable) = True

            End With
            .Add(Field)

            Field = .newField
            With Field
                .Name = "IDGRCOMPANY"
                .FType = SAFDataType.SAFInteger
                .Attributes(ISAFFieldAttributeEnum.SAFFKey) = True
                .Attributes(ISAFFieldAttributeEnum.SAFNullable) = True
                .IndexType = IndexTypeEnum.Secondary
            End With
            .Add(Field)

            Field = .newField
            With Field
                .Name = "IDGRDEPARTMENT"
                .FType = SAFDataType.SAFInteger
                .Attributes(ISAFFieldAttributeEnum.SAFFKey) = True
                .Attributes(ISAFFieldAttributeEnum.SAFNullable) = True

            End With
            .Add(Field)

            Field = .newField
            With Field
                .Name = "IDGRPROJECT"
                .FType = SAFDataType.SAFInteger
                .Attributes(ISAFFieldAttributeEnum.SAFFKey) = True
                .Attributes(ISAFFieldAttributeEnum.SAFNullable) = True

            End With
            .Add(Field)

            Field = .newField
            With Field
                .Name = "IDDRSTORE"
                .FType = SAFDataType.SAFInteger
                .Attributes(ISAFFieldAttributeEnum.SAFFKey) = True
                .Attributes(ISAFFieldAttributeEnum.SAFNullable) = True

            End With
            .Add(Field)

            Field = .newField
            With Field
                .Name = "IDGRARTICLE"
                .FType = SAFDataType.SAFInteger
                .Attributes(ISAFFieldAttributeEnum.SAFFKey) = True
                .Attributes(ISAFFieldAttributeEnum.SAFNullable) = True
                .IndexType = IndexTypeEnum.Secondary
            End With
            .Add(Field)

            Field = .newField
            With Field
                .Name = "IDWRPAYACCOUNT"
                .FType = SAFDataType.SAFInteger
                .Attributes(ISAFFieldAttributeEnum.SAFFKey) = True
                .Attributes(ISAFFieldAttributeEnum.SAFNullable) = True
                .IndexType = IndexTypeEnum.Secondary
            End With
            .Add(Field)

            Field = .newField
            With Field
                .Name = "IDWRPAYHOLDBACK"
                .FType = SAFDataType.SAFInteger
                .Attributes(ISAFFieldAttributeEnum.SAFFKey) = True
                .Attributes(ISAFFieldAttributeEnum.SAFNullable) = True
                .IndexType = IndexTypeEnum.Secondary
            End With
            .Add(Field)

            Field = .newField
            With Field
                .Name = "IDWRINCOME"
                .FType = SAFDataType.SAFInteger
                .Attributes(ISAFFieldAttributeEnum.SAFFKey) = True
                .Attributes(ISAFFieldAttributeEnum.SAFNullable) = True

            End With
            .Add(Field)

            Field = .newField
            With Field
                .Name = "IDWROECD"
                .FType = SAFDataType.SAFInteger
                .Attributes(ISAFFieldAttributeEnum.SAFFKey) = True
                .Attributes(ISAFFieldAttributeEnum.SAFNullable) = True

            End With
            .Add(Field)

            Field = .newField
            With Field
                ' The three account keys each get their own secondary index, and their link fields
                ' all target BRACCOUNT.
                .Name = "IDBRACCOUNT"
                .FType = SAFDataType.SAFInteger
                .Attributes(ISAFFieldAttributeEnum.SAFFKey) = True
                .Attributes(ISAFFieldAttributeEnum.SAFNullable) = True
                .IndexType = IndexTypeEnum.Secondary
            End With
            .Add(Field)

            Field = .newField
            With Field
                .Name = "IDINTERIMACCOUNT"
                .FType = SAFDataType.SAFInteger
                .Attributes(ISAFFieldAttributeEnum.SAFFKey) = True
                .Attributes(ISAFFieldAttributeEnum.SAFNullable) = True
                .IndexType = IndexTypeEnum.Secondary
            End With
            .Add(Field)

            Field = .newField
            With Field
                .Name = "IDEXPENSEACCOUNT"
                .FType = SAFDataType.SAFInteger
                .Attributes(ISAFFieldAttributeEnum.SAFFKey) = True
                .Attributes(ISAFFieldAttributeEnum.SAFNullable) = True
                .IndexType = IndexTypeEnum.Secondary
            End With
            .Add(Field)

            ' Link fields start here. Each names a target object, sets SAFInnerJoin and a query on
            ' ID=<?>. Its LinkProperty pairs the target's ID with the local column given in Value,
            ' here IDWQSTATEMENTROW. The dotted paths in the Field setter reach into these links
            ' by their field name.
            Field = .newField
            With Field
                .Name = "WQSTATEMENTROW"
                .FType = SAFDataType.SAFLink
                .LinkObject = "WQSTATEMENTROW"
                .LinkAttributes = LinkAttributeEnum.SAFInnerJoin
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDWQSTATEMENTROW"
                End With

            End With
            .Add(Field)

            Field = .newField
            With Field
                .Name = "WPSTATMAMOUNT"
                .FType = SAFDataType.SAFLink
                .LinkObject = "WPSTATMAMOUNT"
                .LinkAttributes = LinkAttributeEnum.SAFInnerJoin
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDWPSTATMAMOUNT"
                End With

            End With
            .Add(Field)

            Field = .newField
            With Field
                .Name = "GAREGISTER1"
                .FType = SAFDataType.SAFLink
                .LinkObject = "GAREGISTER1"
                .LinkAttributes = LinkAttributeEnum.SAFInnerJoin
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDGAREGISTER1"
                End With

            End With
            .Add(Field)

            Field = .newField
            With Field
                .Name = "GAREGISTER2"
                .FType = SAFDataType.SAFLink
                .LinkObject = "GAREGISTER2"
                .LinkAttributes = LinkAttributeEnum.SAFInnerJoin
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDGAREGISTER2"
                End With

            End With
            .Add(Field)

            Field = .newField
            With Field
                .Name = "GAREGISTER3"
                .FType = SAFDataType.SAFLink
                .LinkObject = "GAREGISTER3"
                .LinkAttributes = LinkAttributeEnum.SAFInnerJoin
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDGAREGISTER3"
                End With

            End With
            .Add(Field)

            Field = .newField
            With Field
                .Name = "GAREGISTER4"
                .FType = SAFDataType.SAFLink
                .LinkObject = "GAREGISTER4"
                .LinkAttributes = LinkAttributeEnum.SAFInnerJoin
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDGAREGISTER4"
                End With

            End With
            .Add(Field)

            Field = .newField
            With Field
                .Name = "GAREGISTER5"
                .FType = SAFDataType.SAFLink
                .LinkObject = "GAREGISTER5"
                .LinkAttributes = LinkAttributeEnum.SAFInnerJoin
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDGAREGISTER5"
                End With

            End With
            .Add(Field)

            Field = .newField
            With Field
                .Name = "GBREGISTER1"
                .FType = SAFDataType.SAFLink
                .LinkObject = "GBREGISTER1"
                .LinkAttributes = LinkAttributeEnum.SAFInnerJoin
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDGBREGISTER1"
                End With

            End With
            .Add(Field)

            Field = .newField
            With Field
                .Name = "GBREGISTER2"
                .FType = SAFDataType.SAFLink
                .LinkObject = "GBREGISTER2"
                .LinkAttributes = LinkAttributeEnum.SAFInnerJoin
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDGBREGISTER2"
                End With

            End With
            .Add(Field)

            Field = .newField
            With Field
                .Name = "GBREGISTER3"
                .FType = SAFDataType.SAFLink
                .LinkObject = "GBREGISTER3"
                .LinkAttributes = LinkAttributeEnum.SAFInnerJoin
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDGBREGISTER3"
                End With

            End With
            .Add(Field)

            Field = .newField
            With Field
                .Name = "GBREGISTER4"
                .FType = SAFDataType.SAFLink
                .LinkObject = "GBREGISTER4"
                .LinkAttributes = LinkAttributeEnum.SAFInnerJoin
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDGBREGISTER4"
                End With

            End With
            .Add(Field)

            Field = .newField
            With Field
                .Name = "GBREGISTER5"
                .FType = SAFDataType.SAFLink
                .LinkObject = "GBREGISTER5"
                .LinkAttributes = LinkAttributeEnum.SAFInnerJoin
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDGBREGISTER5"
                End With

            End With
            .Add(Field)

            Field = .newField
            With Field
                .Name = "SAFUSER"
                .FType = SAFDataType.SAFLink
                .LinkObject = "SAFUSER"
                .LinkAttributes = LinkAttributeEnum.SAFInnerJoin
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDSAFUSER"
                End With

            End With
            .Add(Field)

            Field = .newField
            With Field
                .Name = "WRPERSON"
                .FType = SAFDataType.SAFLink
                .LinkObject = "WRPERSON"
                .LinkAttributes = LinkAttributeEnum.SAFInnerJoin
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDWRPERSON"
                End With

            End With
            .Add(Field)

            ' The link name WORKER differs from its target EREMPLOYEE. Dotted Field paths use the
            ' link name before the dot, not the target name.
            Field = .newField
            With Field
                .Name = "WORKER"
                .FType = SAFDataType.SAFLink
                .LinkObject = "EREMPLOYEE"
                .LinkAttributes = LinkAttributeEnum.SAFInnerJoin
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDWORKER"
                End With

            End With
            .Add(Field)

            Field = .newField
            With Field
                .Name = "GRCOMPANY"
                .FType = SAFDataType.SAFLink
                .LinkObject = "GRCOMPANY"
                .LinkAttributes = LinkAttributeEnum.SAFInnerJoin
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDGRCOMPANY"
                End With

            End With
            .Add(Field)

            Field = .newField
            With Field
                .Name = "GRDEPARTMENT"
                .FType = SAFDataType.SAFLink
                .LinkObject = "GRDEPARTMENT"
                .LinkAttributes = LinkAttributeEnum.SAFInnerJoin
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDGRDEPARTMENT"
                End With

            End With
            .Add(Field)

            Field = .newField
            With Field
                .Name = "GRPROJECT"
                .FType = SAFDataType.SAFLink
                .LinkObject = "GRPROJECT"
                .LinkAttributes = LinkAttributeEnum.SAFInnerJoin
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDGRPROJECT"
                End With

            End With
            .Add(Field)

            Field = .newField
            With Field
                .Name = "DRSTORE"
                .FType = SAFDataType.SAFLink
                .LinkObject = "DRSTORE"
                .LinkAttributes = LinkAttributeEnum.SAFInnerJoin
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDDRSTORE"
                End With

            End With
            .Add(Field)

            Field = .newField
            With Field
                .Name = "GRARTICLE"
                .FType = SAFDataType.SAFLink
                .LinkObject = "GRARTICLE"
                .LinkAttributes = LinkAttributeEnum.SAFInnerJoin
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDGRARTICLE"
                End With

            End With
            .Add(Field)

            Field = .newField
            With Field
                .Name = "WRPAYACCOUNT"
                .FType = SAFDataType.SAFLink
                .LinkObject = "WRPAYACCOUNT"
                .LinkAttributes = LinkAttributeEnum.SAFInnerJoin
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDWRPAYACCOUNT"
                End With

            End With
            .Add(Field)

            Field = .newField
            With Field
                .Name = "WRPAYHOLDBACK"
                .FType = SAFDataType.SAFLink
                .LinkObject = "WRPAYHOLDBACK"
                .LinkAttributes = LinkAttributeEnum.SAFInnerJoin
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDWRPAYHOLDBACK"
                End With

            End With
            .Add(Field)

            Field = .newField
            With Field
                .Name = "WRINCOME"
                .FType = SAFDataType.SAFLink
                .LinkObject = "WRINCOME"
                .LinkAttributes = LinkAttributeEnum.SAFInnerJoin
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDWRINCOME"
                End With

            End With
            .Add(Field)

            Field = .newField
            With Field
                .Name = "WROECD"
                .FType = SAFDataType.SAFLink
                .LinkObject = "WROECD"
                .LinkAttributes = LinkAttributeEnum.SAFInnerJoin
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDWROECD"
                End With

            End With
            .Add(Field)

            Field = .newField
            With Field
                .Name = "BRACCOUNT"
                .FType = SAFDataType.SAFLink
                .LinkObject = "BRACCOUNT"
                .LinkAttributes = LinkAttributeEnum.SAFInnerJoin
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDBRACCOUNT"
                End With

            End With
            .Add(Field)

            ' INTERIMACCOUNT and EXPENSEACCOUNT reuse BRACCOUNT as target, like the BRACCOUNT
            ' link. The three links read the same object type and differ only in the local column
            ' named in Value.
            Field = .newField
            With Field
                .Name = "INTERIMACCOUNT"
                .FType = SAFDataType.SAFLink
                .LinkObject = "BRACCOUNT"
                .LinkAttributes = LinkAttributeEnum.SAFInnerJoin
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDINTERIMACCOUNT"
                End With

            End With
            .Add(Field)

            Field = .newField
            With Field
                .Name = "EXPENSEACCOUNT"
                .FType = SAFDataType.SAFLink
                .LinkObject = "BRACCOUNT"
                .LinkAttributes = LinkAttributeEnum.SAFInnerJoin
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDEXPENSEACCOUNT"
                End With

            End With
            .Add(Field)

        End With

        ' Set once the field list is complete. The Query, Filter and Order members of this wrapper
        ' later read or replace values on the inner object, so a new Query replaces this base
        ' SELECT.
        mData.Query = "SELECT * FROM WPSTATEMENTROW"
    End Sub

    ''' <summary>
    ''' Fixed type name reported to callers. It does not come from the query or the inner object.
    ''' </summary>
    Private ReadOnly Property ISAFObject_SAFType() As String Implements ISAFObject.SAFType
        Get
            Return "WPStatementRow"
        End Get
    End Property

    ''' <summary>
    ''' Init and the record members after it return the inner object's result unchanged. This
    ''' wrapper adds no checks of its own around them.
    ''' </summary>
    Private Function ISAFObject_Init() As Boolean Implements ISAFObject.Init
        Return mData.Init
    End Function

    ''' <summary>
    ''' The False that the Attributes getter reports for SAFCanAppend is not consulted here. Whether
    ''' a new row starts is up to the inner AddNew.
    ''' </summary>
    Private Function ISAFObject_AddNew() As Boolean Implements ISAFObject.AddNew
        ISAFObject_AddNew = mData.AddNew
    End Function

    Private Function ISAFObject_Update() As Boolean Implements ISAFObject.Update
        ISAFObject_Update = mData.Update
    End Function

    Private Function ISAFObject_CancelUpdate() As Boolean Implements ISAFObject.CancelUpdate
        Return mData.CancelUpdate
    End Function

    ''' <summary>
    ''' As with AddNew, the False reported for SAFCanDelete is not consulted. The inner Delete
    ''' decides the outcome.
    ''' </summary>
    Private Function ISAFObject_Delete() As Boolean Implements ISAFObject.Delete
        Return mData.Delete
    End Function

    ''' <summary>
    ''' off and start pass through unchanged. A start of Nothing is forwarded as Nothing.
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

    ''' <summary>
    ''' Row count of the inner object's current result, read on each access.
    ''' </summary>
    Private ReadOnly Property ISAFObject_Count() As Integer Implements ISAFObject.Count
        Get
            Return mData.Count
        End Get
    End Property

    ''' <summary>
    ''' When the caller omits the flags, the defaults are passed unchanged: member query on, deep
    ''' off, local off.
    ''' </summary>
    Private Function ISAFObject_Requery(Optional ByVal memberQuery As Boolean = True, Optional ByVal deep As Boolean = False, Optional ByVal localQuery As Boolean = False) As Boolean Implements ISAFObject.Requery
        Return mData.Requery(memberQuery, deep, localQuery)
    End Function

    ''' <summary>
    ''' An omitted direction arrives as Nothing, which for an enum parameter is its zero value, and
    ''' is passed on as that value.
    ''' </summary>
    Private Function ISAFObject_Find(ByVal vFind As String, Optional ByVal direction As SAFFindDirectionEnum = Nothing) As Boolean Implements ISAFObject.Find
        Return mData.Find(vFind, direction)
    End Function

    ''' <summary>
    ''' The index definitions under SAFParams are fixed text. They do not follow a structure changed
    ''' this way.
    ''' </summary>
    Private Function ISAFObject_ChangeStructure(ByVal newFields As ISAFFields) As Boolean Implements ISAFObject.ChangeStructure
        Return mData.ChangeStructure(newFields)
    End Function

    Private ReadOnly Property ISAFObject_LinkProperty() As ISAFProperty Implements ISAFObject.LinkProperty
        Get
            Return mData.LinkProperty
        End Get
    End Property

    ''' <summary>
    ''' Defaults of -1 rows, Nothing for start and fields, and bookmarks included are handed to the
    ''' inner GetRows as they are.
    ''' </summary>
    Private Function ISAFObject_GetRows(Optional ByVal rows As Integer = -1, Optional ByVal start As Object = Nothing, Optional ByVal fields As Object = Nothing, Optional ByVal includeBookmarks As Boolean = True) As Object Implements ISAFObject.GetRows
        Return mData.GetRows(rows, start, fields, includeBookmarks)
    End Function

    ''' <summary>
    ''' The field collection comes from the inner object, the one InitFields filled, so this wrapper
    ''' keeps no field list of its own.
    ''' </summary>
    Private ReadOnly Property ISAFObject_Fields() As ISAFFields Implements ISAFObject.Fields
        Get
            Return mData.Fields
        End Get
    End Property

    ''' <summary>
    ''' Routes the let form through the Field property so both entry points share the same
    ''' branching.
    ''' </summary>
    Private Sub ISAFObject_let_Field(ByVal pIndex As String, ByVal pValue As Object) Implements ISAFObject.let_Field
        ISAFObject_Field(pIndex) = pValue
    End Sub

    ''' <summary>
    ''' Reads go straight to the inner field. Writes take one of three paths, depending on whether
    ''' the value is an object reference and whether the name contains a dot.
    ''' </summary>
    Private Property ISAFObject_Field(ByVal pIndex As String) As Object Implements ISAFObject.Field
        Get
            Return mData.Field(pIndex)
        End Get
        Set(ByVal value As Object)
            ' Object references other than strings are stored through the property's Set form.
            ' Strings and value types take the let path below.
            If IsReference(value) AndAlso Not TypeOf value Is String Then
                mData.Field(pIndex) = value
            Else
                ' A dotted name addresses a field of a linked object. For GRCOMPANY.X, InStr gives
                ' 10, Left(pIndex, 9) is GRCOMPANY and Mid(pIndex, 11) is X. Only the first dot
                ' splits, so A.B.C writes field B.C of link A.
                If InStr(1, pIndex, ".") > 0 Then
                    ' Before writing through a link, the inner object is given read, write and
                    ' append rights, passed as one summed attribute index. The Attributes getter
                    ' still reports SAFCanAppend as False afterwards, because it never asks the
                    ' inner object for that attribute.
                    mData.let_Attributes(ISAFObjectAttributeEnum.SAFCanRead + ISAFObjectAttributeEnum.SAFCanWrite + ISAFObjectAttributeEnum.SAFCanAppend, True)
                    Dim p As Integer = InStr(1, pIndex, ".")
                    ' The link field's value is cast to ISAFObject. If the name before the dot
                    ' holds Nothing or a value that is not an ISAFObject, this line throws.
                    CType(mData.Field(Left(pIndex, p - 1)), ISAFObject).Field(Mid(pIndex, p + 1)) = value
                Else
                    ' Undotted plain values are written with the inner object's let form.
                    mData.let_Field(pIndex, value)
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' Sort order lives only on the inner object. The wrapper neither stores nor checks it.
    ''' </summary>
    Private Property ISAFObject_Order() As String Implements ISAFObject.Order
        Get
            Return mData.Order
        End Get
        Set(ByVal Value As String)
            mData.Order() = Value
        End Set
    End Property

    ''' <summary>
    ''' The filter text is likewise kept only on the inner object.
    ''' </summary>
    Private Property ISAFObject_Filter() As String Implements ISAFObject.Filter
        Get
            Return mData.Filter
        End Get
        Set(ByVal Value As String)
            mData.Filter() = Value
        End Set
    End Property

    ''' <summary>
    ''' Reading gives the SELECT that InitFields set unless a caller has replaced it. Setting it
    ''' replaces that base query on the inner object.
    ''' </summary>
    Private Property ISAFObject_Query() As String Implements ISAFObject.Query
        Get
            Return mData.Query
        End Get
        Set(ByVal Value As String)
            mData.Query() = Value
        End Set
    End Property

    ''' <summary>
    ''' BOF and EOF come from the inner object, since this wrapper has no cursor of its own.
    ''' </summary>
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

    ''' <summary>
    ''' Validation is done by the inner object. On failure, its SAFErrorDescription attribute is
    ''' copied into mErrorDescription before False is returned, so the text stays available through
    ''' the Attributes getter.
    ''' </summary>
    Private ReadOnly Property ISAFObject_IsValid() As Boolean Implements ISAFObject.IsValid
        Get
            Dim b As Boolean = mData.IsValid
            If Not b Then
                mErrorDescription = CType(mData.Attributes(ISAFObjectAttributeEnum.SAFErrorDescription), String)
                Return False
            End If
            ' Reached only after the inner check passed, so this line and the next both return
            ' True. Being at EOF does not make validation fail.
            If mData.EOF Then Return True

            Return b
        End Get
    End Property

    ''' <summary>
    ''' Bookmark values are produced and accepted by the inner object. The wrapper neither stores
    ''' nor checks them.
    ''' </summary>
    Private Property ISAFObject_Bookmark() As Object Implements ISAFObject.Bookmark
        Get
            Return mData.Bookmark
        End Get
        Set(ByVal value As Object)
            mData.Bookmark() = value
        End Set
    End Property

    ''' <summary>
    ''' Routes the let form through the Attributes property so its setter branching applies.
    ''' </summary>
    Private Sub ISAFObject_let_Attributes(ByVal pIndex As ISAFObjectAttributeEnum, ByVal pValue As Object) Implements ISAFObject.let_Attributes
        ISAFObject_Attributes(pIndex) = pValue
    End Sub

    ''' <summary>
    ''' The getter answers four attributes itself and forwards the rest. The setter forwards every
    ''' attribute, so values set for SAFParams, SAFErrorDescription, SAFCanDelete or SAFCanAppend do
    ''' not change what this getter returns.
    ''' </summary>
    Private Property ISAFObject_Attributes(ByVal index As ISAFObjectAttributeEnum) As Object Implements ISAFObject.Attributes
        Get
            Select Case index
                Case ISAFObjectAttributeEnum.SAFParams
                    ' A new parameter set is built on each read, so changes a caller makes to a
                    ' returned set do not appear in the next read.
                    Dim params As ISAFParams = mSAFConnect.Parent.newISAFParams()

                    ' ID is named as both clustered and primary key, matching the primary index on
                    ' the ID field in InitFields.
                    ParamsValue(params, "Clustered") = "ID"
                    ParamsValue(params, "Primary") = "ID"
                    ' Each secondary index is named I_WPStatementRow_ plus its column and lists
                    ' that column as Field_1, its only field. The ten entries match the ten fields
                    ' given IndexTypeEnum.Secondary in InitFields.
                    ParamsValue(params, "I_WPStatementRow_IDWQSTATEMENTROW", "Field_1") = "IDWQSTATEMENTROW"
                    ParamsValue(params, "I_WPStatementRow_IDWPSTATMAMOUNT", "Field_1") = "IDWPSTATMAMOUNT"
                    ParamsValue(params, "I_WPStatementRow_IDWRPERSON", "Field_1") = "IDWRPERSON"
                    ParamsValue(params, "I_WPStatementRow_IDGRCOMPANY", "Field_1") = "IDGRCOMPANY"
                    ParamsValue(params, "I_WPStatementRow_IDGRARTICLE", "Field_1") = "IDGRARTICLE"
                    ParamsValue(params, "I_WPStatementRow_IDWRPAYACCOUNT", "Field_1") = "IDWRPAYACCOUNT"
                    ParamsValue(params, "I_WPStatementRow_IDWRPAYHOLDBACK", "Field_1") = "IDWRPAYHOLDBACK"
                    ParamsValue(params, "I_WPStatementRow_IDBRACCOUNT", "Field_1") = "IDBRACCOUNT"
                    ParamsValue(params, "I_WPStatementRow_IDINTERIMACCOUNT", "Field_1") = "IDINTERIMACCOUNT"
                    ParamsValue(params, "I_WPStatementRow_IDEXPENSEACCOUNT", "Field_1") = "IDEXPENSEACCOUNT"

                    Return params

                ' Returns the text saved by the last failed IsValid, or the initial empty text if
                ' none has failed.
                Case ISAFObjectAttributeEnum.SAFErrorDescription
                    Return mErrorDescription

                ' Delete and append are reported as not allowed whatever the inner object holds,
                ' including the append right that the dotted Field setter grants it.
                Case ISAFObjectAttributeEnum.SAFCanDelete
                    Return False

                Case ISAFObjectAttributeEnum.SAFCanAppend
                    Return False

                ' All other attributes, such as the read and write rights, come from the inner
                ' object.
                Case Else
                    Return mData.Attributes(index)

            End Select
        End Get
        Set(ByVal value As Object)
            ' Same split as the Field setter: non-string object references use the Set form, and
            ' all other values use the let form.
            If IsReference(value) AndAlso Not TypeOf value Is String Then
                mData.Attributes(index) = value
            Else
                mData.let_Attributes(index, value)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Tag is stored on the inner object, not in this wrapper.
    ''' </summary>
    Private Property ISAFObject_Tag() As Object Implements ISAFObject.Tag
        Get
            Return mData.Tag
        End Get
        Set(ByVal Value As Object)
            mData.Tag() = Value
        End Set
    End Property

    Private Property ISAFObject_SAFConnect() As ISAFConnect Implements ISAFObject.SAFConnect
        Get
            Return mSAFConnect
        End Get
        Set(ByVal Value As ISAFConnect)
            ' Each assignment replaces mSAFConnect, but the inner object is created and given a
            ' connection only on the first. Later assignments leave the inner object's connection
            ' as it was.
            mSAFConnect = Value
            If mData Is Nothing Then
                ' The inner object exists only from this line on, so InitFields must run after it.
                ' Parent and SAFConnect are set on the inner object before the fields are
                ' declared.
                mData = mSAFConnect.GetISAFObjectImpl()
                ' The inner object's parent is this wrapper, while mParent holds the wrapper's own
                ' parent as set by callers.
                mData.Parent = Me
                mData.SAFConnect = mSAFConnect
                InitFields()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Parent is only stored and returned. It is not passed to the inner object, whose parent stays
    ''' this wrapper.
    ''' </summary>
    Private Property ISAFObject_Parent() As ISAFObject Implements ISAFObject.Parent
        Get
            Return mParent
        End Get
        Set(ByVal Value As ISAFObject)
            mParent = Value
        End Set
    End Property
End Class
