' Defines a COM-visible business object for a payout row table that wraps a generic ISAFObject
' obtained from the connection and forwards almost every ISAFObject member to it. Assigning
' SAFConnect is the entry point: the first assignment creates the inner object, makes this wrapper
' its parent and runs InitFields, which builds the column schema, the links to three related
' objects and the base query. Until that assignment mData is Nothing, so every other member
' depends on it having happened first. The wrapper's own logic sits in a few members: Execute
' builds default parameters, the Field setter resolves dotted paths into linked objects,
' Attributes answers index, lock and error queries itself, and IsValid keeps the inner error text
' for later reads.
Imports System.Runtime.InteropServices
Imports Mellaria.SAF.ServFunctions
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.SAFTypeLibNET

''' <summary>
''' With ClassInterfaceType.None and ISAFObject as the default interface, COM clients reach this
''' class only through ISAFObject; because every implementing member is Private, .NET callers also
''' have to go through that interface.
''' </summary>
<ComVisible(True)> _
<ProgId("WPPayoutRow_NET.WPPayoutRow")> _
<ClassInterface(ClassInterfaceType.None)> _
<ComDefaultInterface(GetType(ISAFObject))> _
Public Class WPPayoutRow
    Implements ISAFObject

    ''' <summary>
    ''' Connection received through the SAFConnect property; its Parent creates the parameter
    ''' objects used in Execute and in Attributes(SAFGetAll), so both fail while it is Nothing.
    ''' </summary>
    Private mSAFConnect As ISAFConnect
    ''' <summary>
    ''' Inner generic object that does the real data work. It is created only on the first
    ''' SAFConnect assignment and is never replaced, so all forwarding members need that assignment
    ''' first.
    ''' </summary>
    Private mData As ISAFObject
    ''' <summary>
    ''' Value reported through ISAFObject.Parent. It is only stored here, while the inner object's
    ''' own Parent is always set to this wrapper.
    ''' </summary>
    Private mParent As ISAFObject

    ''' <summary>
    ''' Last error text, captured by IsValid when validation fails and returned for
    ''' SAFErrorLongDescription. It is empty until the first failure, and a later successful check
    ''' does not clear it.
    ''' </summary>
    Private mErrorDescription As String = ""

    ''' <summary>
    ''' Runs a named action on the inner object. When the caller passes no params, a new set is
    ''' created and stored in params, and because params is ByRef the caller gets it back; pID is
    ''' then written under ID. An Integer compared with Nothing is compared with 0, so pID = 0
    ''' counts as not given, and pID is ignored entirely when params are supplied. Example:
    ''' Execute("X", Nothing, 42) sends a fresh params object holding 42 under ID.
    ''' </summary>
    Private Function ISAFObject_Execute(ByVal name As String, Optional ByRef params As ISAFParams = Nothing, Optional ByVal pID As Integer = Nothing) As Object Implements ISAFObject.Execute
        If params Is Nothing Then
            params = mSAFConnect.Parent.newISAFParams()
            If pID <> Nothing Then
                SAFServFunctions.ParamsValue(params, "ID", "1") = pID
            End If
        End If

        Dim l_name As String = name

        ' The action name goes through unchanged; this wrapper gives no action name a meaning of
        ' its own and returns whatever the inner object returns.
        ISAFObject_Execute = mData.Execute(name, params)

    End Function

    ''' <summary>
    ''' Builds the schema of the inner object: a unique ID, a flags byte, groups of currency
    ''' amounts, three foreign key columns and three link fields tied to those keys, then sets the
    ''' base query. It is called only from the SAFConnect setter, immediately after mData exists.
    ''' </summary>
    Private Sub InitFields()
        Dim l_fs As ISAFFields
        Dim l_f As ISAFField

        l_fs = mData.Fields
        ' Clearing first means the collection ends up holding exactly the fields added below,
        ' whatever the inner object held before.
        l_fs.Clear()

        ' Every block follows the same pattern: the collection creates a field, the With block
        ' configures it, and Add registers it. l_f is reused for each new field.
        l_f = l_fs.newField()
        With l_f
            .Name = "ID"
            .FType = SAFDataType.SAFLong
            .Attributes(ISAFFieldAttributeEnum.SAFIsVisible) = True
            .Attributes(ISAFFieldAttributeEnum.SAFIsReadOnly) = True
            ' ID is the only field with a unique index. Attributes(SAFGetAll) also names ID as the
            ' clustered and primary index, so the two places must change together if the key
            ' changes.
            .IndexType = IndexTypeEnum.UniqueIndex
        End With
        l_fs.Add(l_f)

        l_f = l_fs.newField()
        With l_f
            ' SYS_FLAGS is read-only like ID but, unlike ID, is not given the visible attribute.
            .Name = "SYS_FLAGS"
            .FType = SAFDataType.SAFByte
            .Attributes(ISAFFieldAttributeEnum.SAFIsReadOnly) = True
        End With
        l_fs.Add(l_f)

        ' From here the currency fields come in groups of three: a base name, the same name with
        ' BASE, and the same name with REF. All of them get the currency type and
        ' SAFIsWriteOnRead, so a new amount added in the same form keeps the pattern consistent.
        l_f = l_fs.newField()
        With l_f
            .Name = "ACCOUNTAMOUNT"
            .FType = SAFDataType.SAFCurrency
            .Attributes(ISAFFieldAttributeEnum.SAFIsWriteOnRead) = True
        End With
        l_fs.Add(l_f)

        l_f = l_fs.newField()
        With l_f
            .Name = "ACCOUNTAMOUNTBASE"
            .FType = SAFDataType.SAFCurrency
            .Attributes(ISAFFieldAttributeEnum.SAFIsWriteOnRead) = True
        End With
        l_fs.Add(l_f)

        l_f = l_fs.newField()
        With l_f
            .Name = "ACCOUNTAMOUNTREF"
            .FType = SAFDataType.SAFCurrency
            .Attributes(ISAFFieldAttributeEnum.SAFIsWriteOnRead) = True
        End With
        l_fs.Add(l_f)

        l_f = l_fs.newField()
        With l_f
            .Name = "ACUNEMPLI"
            .FType = SAFDataType.SAFCurrency
            .Attributes(ISAFFieldAttributeEnum.SAFIsWriteOnRead) = True
        End With
        l_fs.Add(l_f)

        l_f = l_fs.newField()
        With l_f
            .Name = "ACUNEMPLIBASE"
            .FType = SAFDataType.SAFCurrency
            .Attributes(ISAFFieldAttributeEnum.SAFIsWriteOnRead) = True
        End With
        l_fs.Add(l_f)

        l_f = l_fs.newField()
        With l_f
            .Name = "ACUNEMPLIREF"
            .FType = SAFDataType.SAFCurrency
            .Attributes(ISAFFieldAttributeEnum.SAFIsWriteOnRead) = True
        End With
        l_fs.Add(l_f)

        l_f = l_fs.newField()
        With l_f
            .Name = "AHOLDBACKAMOUNT"
            .FType = SAFDataType.SAFCurrency
            .Attributes(ISAFFieldAttributeEnum.SAFIsWriteOnRead) = True
        End With
        l_fs.Add(l_f)

        l_f = l_fs.newField()
        With l_f
            .Name = "AHOLDBACKAMOUNTBASE"
            .FType = SAFDataType.SAFCurrency
            .Attributes(ISAFFieldAttributeEnum.SAFIsWriteOnRead) = True
        End With
        l_fs.Add(l_f)

        l_f = l_fs.newField()
        With l_f
            .Name = "AHOLDBACKAMOUNTREF"
            .FType = SAFDataType.SAFCurrency
            .Attributes(ISAFFieldAttributeEnum.SAFIsWriteOnRead) = True
        End With
        l_fs.Add(l_f)

        l_f = l_fs.newField()
        With l_f
            .Name = "AINCOMETAX"
            .FType = SAFDataType.SAFCurrency
            .Attributes(ISAFFieldAttributeEnum.SAFIsWriteOnRead) = True
        End With
        l_fs.Add(l_f)

        l_f = l_fs.newField()
        With l_f
            .Name = "AINCOMETAXBASE"
            .FType = SAFDataType.SAFCurrency
            .Attributes(ISAFFieldAttributeEnum.SAFIsWriteOnRead) = True
        End With
        l_fs.Add(l_f)

        l_f = l_fs.newField()
        With l_f
            .Name = "AINCOMETAXREF"
            .FType = SAFDataType.SAFCurrency
            .Attributes(ISAFFieldAttributeEnum.SAFIsWriteOnRead) = True
        End With
        l_fs.Add(l_f)

        l_f = l_fs.newField()
        With l_f
            .Name = "ALIVING"
            .FType = SAFDataType.SAFCurrency
            .Attributes(ISAFFieldAttributeEnum.SAFIsWriteOnRead) = True
        End With
        l_fs.Add(l_f)

        l_f = l_fs.newField()
        With l_f
            .Name = "ALIVINGBASE"
            .FType = SAFDataType.SAFCurrency
            .Attributes(ISAFFieldAttributeEnum.SAFIsWriteOnRead) = True
        End With
        l_fs.Add(l_f)

        l_f = l_fs.newField()
        With l_f
            .Name = "ALIVINGREF"
            .FType = SAFDataType.SAFCurrency
            .Attributes(ISAFFieldAttributeEnum.SAFIsWriteOnRead) = True
        End With
        l_fs.Add(l_f)

        l_f = l_fs.newField()
        With l_f
            .Name = "AMOUNT"
            .FType = SAFDataType.SAFCurrency
            .Attributes(ISAFFieldAttributeEnum.SAFIsWriteOnRead) = True
        End With
        l_fs.Add(l_f)

        l_f = l_fs.newField()
        With l_f
            .Name = "AMOUNTBASE"
            .FType = SAFDataType.SAFCurrency
            .Attributes(ISAFFieldAttributeEnum.SAFIsWriteOnRead) = True
        End With
        l_fs.Add(l_f)

        l_f = l_fs.newField()
        With l_f
            .Name = "AMOUNTREF"
            .FType = SAFDataType.SAFCurrency
            .Attributes(ISAFFieldAttributeEnum.SAFIsWriteOnRead) = True
        End With
        l_fs.Add(l_f)

        l_f = l_fs.newField()
        With l_f
            .Name = "APAYOUTAMOUNT"
            .FType = SAFDataType.SAFCurrency
            .Attributes(ISAFFieldAttributeEnum.SAFIsWriteOnRead) = True
        End With
        l_fs.Add(l_f)

        l_f = l_fs.newField()
        With l_f
            .Name = "APAYOUTAMOUNTBASE"
            .FType = SAFDataType.SAFCurrency
            .Attributes(ISAFFieldAttributeEnum.SAFIsWriteOnRead) = True
        End With
        l_fs.Add(l_f)

        l_f = l_fs.newField()
        With l_f
            .Name = "APAYOUTAMOUNTREF"
            .FType = SAFDataType.SAFCurrency
            .Attributes(ISAFFieldAttributeEnum.SAFIsWriteOnRead) = True
        End With
        l_fs.Add(l_f)

        l_f = l_fs.newField()
        With l_f
            .Name = "APENSIONI"
            .FType = SAFDataType.SAFCurrency
            .Attributes(ISAFFieldAttributeEnum.SAFIsWriteOnRead) = True
        End With
        l_fs.Add(l_f)

        l_f = l_fs.newField()
        With l_f
            .Name = "APENSIONIBASE"
            .FType = SAFDataType.SAFCurrency
            .Attributes(ISAFFieldAttributeEnum.SAFIsWriteOnRead) = True
        End With
        l_fs.Add(l_f)

        l_f = l_fs.newField()
        With l_f
            .Name = "APENSIONIREF"
            .FType = SAFDataType.SAFCurrency
            .Attributes(ISAFFieldAttributeEnum.SAFIsWriteOnRead) = True
        End With
        l_fs.Add(l_f)

        l_f = l_fs.newField()
        With l_f
            .Name = "ASOCIALSPAYMENT"
            .FType = SAFDataType.SAFCurrency
            .Attributes(ISAFFieldAttributeEnum.SAFIsWriteOnRead) = True
        End With
        l_fs.Add(l_f)

        l_f = l_fs.newField()
        With l_f
            .Name = "ASOCIALSPAYMENTBASE"
            .FType = SAFDataType.SAFCurrency
            .Attributes(ISAFFieldAttributeEnum.SAFIsWriteOnRead) = True
        End With
        l_fs.Add(l_f)

        l_f = l_fs.newField()
        With l_f
            .Name = "ASOCIALSPAYMENTREF"
            .FType = SAFDataType.SAFCurrency
            .Attributes(ISAFFieldAttributeEnum.SAFIsWriteOnRead) = True
        End With
        l_fs.Add(l_f)

        l_f = l_fs.newField()
        With l_f
            .Name = "AUNEMPLI"
            .FType = SAFDataType.SAFCurrency
            .Attributes(ISAFFieldAttributeEnum.SAFIsWriteOnRead) = True
        End With
        l_fs.Add(l_f)

        l_f = l_fs.newField()
        With l_f
            .Name = "AUNEMPLIBASE"
            .FType = SAFDataType.SAFCurrency
            .Attributes(ISAFFieldAttributeEnum.SAFIsWriteOnRead) = True
        End With
        l_fs.Add(l_f)

        l_f = l_fs.newField()
        With l_f
            .Name = "AUNEMPLIREF"
            .FType = SAFDataType.SAFCurrency
            .Attributes(ISAFFieldAttributeEnum.SAFIsWriteOnRead) = True
        End With
        l_fs.Add(l_f)

        l_f = l_fs.newField()
        With l_f
            .Name = "AUNIONTAX"
            .FType = SAFDataType.SAFCurrency
            .Attributes(ISAFFieldAttributeEnum.SAFIsWriteOnRead) = True
        End With
        l_fs.Add(l_f)

        l_f = l_fs.newField()
        With l_f
            .Name = "AUNIONTAXBASE"
            .FType = SAFDataType.SAFCurrency
            .Attributes(ISAFFieldAttributeEnum.SAFIsWriteOnRead) = True
        End With
        l_fs.Add(l_f)

        l_f = l_fs.newField()
        With l_f
            .Name = "AUNIONTAXREF"
            .FType = SAFDataType.SAFCurrency
            .Attributes(ISAFFieldAttributeEnum.SAFIsWriteOnRead) = True
        End With
        l_fs.Add(l_f)

        l_f = l_fs.newField()
        With l_f
            .Name = "CUNEMPLINSURANCE"
            .FType = SAFDataType.SAFCurrency
            .Attributes(ISAFFieldAttributeEnum.SAFIsWriteOnRead) = True
        End With
        l_fs.Add(l_f)

        l_f = l_fs.newField()
        With l_f
            .Name = "CUNEMPLINSURANCEBASE"
            .FType = SAFDataType.SAFCurrency
            .Attributes(ISAFFieldAttributeEnum.SAFIsWriteOnRead) = True
        End With
        l_fs.Add(l_f)

        l_f = l_fs.newField()
        With l_f
            .Name = "CUNEMPLINSURANCEREF"
            .FType = SAFDataType.SAFCurrency
            .Attributes(ISAFFieldAttributeEnum.SAFIsWriteOnRead) = True
        End With
        l_fs.Add(l_f)

        l_f = l_fs.newField()
        With l_f
            .Name = "DUEAMOUNT"
            .FType = SAFDataType.SAFCurrency
            .Attributes(ISAFFieldAttributeEnum.SAFIsWriteOnRead) = True
        End With
        l_fs.Add(l_f)

        l_f = l_fs.newField()
        With l_f
            .Name = "DUEAMOUNTBASE"
            .FType = SAFDataType.SAFCurrency
            .Attributes(ISAFFieldAttributeEnum.SAFIsWriteOnRead) = True
        End With
        l_fs.Add(l_f)

        l_f = l_fs.newField()
        With l_f
            .Name = "DUEAMOUNTREF"
            .FType = SAFDataType.SAFCurrency
            .Attributes(ISAFFieldAttributeEnum.SAFIsWriteOnRead) = True
        End With
        l_fs.Add(l_f)

        ' Names such as HOLDBACKAMOUNT and AHOLDBACKAMOUNT are separate columns with identical
        ' settings; nothing in this class relates one to the other.
        l_f = l_fs.newField()
        With l_f
            .Name = "HOLDBACKAMOUNT"
            .FType = SAFDataType.SAFCurrency
            .Attributes(ISAFFieldAttributeEnum.SAFIsWriteOnRead) = True
        End With
        l_fs.Add(l_f)

        l_f = l_fs.newField()
        With l_f
            .Name = "HOLDBACKAMOUNTBASE"
            .FType = SAFDataType.SAFCurrency
            .Attributes(ISAFFieldAttributeEnum.SAFIsWriteOnRead) = True
        End With
        l_fs.Add(l_f)

        l_f = l_fs.newField()
        With l_f
            .Name = "HOLDBACKAMOUNTREF"
            .FType = SAFDataType.SAFCurrency
            .Attributes(ISAFFieldAttributeEnum.SAFIsWriteOnRead) = True
        End With
        l_fs.Add(l_f)

        l_f = l_fs.newField()
        With l_f
            .Name = "INCOMETAX"
            .FType = SAFDataType.SAFCurrency
            .Attributes(ISAFFieldAttributeEnum.SAFIsWriteOnRead) = True
        End With
        l_fs.Add(l_f)

        l_f = l_fs.newField()
        With l_f
            .Name = "INCOMETAXBASE"
            .FType = SAFDataType.SAFCurrency
            .Attributes(ISAFFieldAttributeEnum.SAFIsWriteOnRead) = True
        End With
        l_fs.Add(l_f)

        l_f = l_fs.newField()
        With l_f
            .Name = "INCOMETAXREF"
            .FType = SAFDataType.SAFCurrency
            .Attributes(ISAFFieldAttributeEnum.SAFIsWriteOnRead) = True
        End With
        l_fs.Add(l_f)

        l_f = l_fs.newField()
        With l_f
            .Name = "LIVING"
            .FType = SAFDataType.SAFCurrency
            .Attributes(ISAFFieldAttributeEnum.SAFIsWriteOnRead) = True
        End With
        l_fs.Add(l_f)

        l_f = l_fs.newField()
        With l_f
            .Name = "LIVINGBASE"
            .FType = SAFDataType.SAFCurrency
            .Attributes(ISAFFieldAttributeEnum.SAFIsWriteOnRead) = True
        End With
        l_fs.Add(l_f)

        l_f = l_fs.newField()
        With l_f
            .Name = "LIVINGREF"
            .FType = SAFDataType.SAFCurrency
            .Attributes(ISAFFieldAttributeEnum.SAFIsWriteOnRead) = True
        End With
        l_fs.Add(l_f)

        l_f = l_fs.newField()
        With l_f
            .Name = "PAYOUTAMOUNT"
            .FType = SAFDataType.SAFCurrency
            .Attributes(ISAFFieldAttributeEnum.SAFIsWriteOnRead) = True
        End With
        l_fs.Add(l_f)

        l_f = l_fs.newField()
        With l_f
            .Name = "PAYOUTAMOUNTBASE"
            .FType = SAFDataType.SAFCurrency
            .Attributes(ISAFFieldAttributeEnum.SAFIsWriteOnRead) = True
        End With
        l_fs.Add(l_f)

        l_f = l_fs.newField()
        With l_f
            .Name = "PAYOUTAMOUNTREF"
            .FType = SAFDataType.SAFCurrency
            .Attributes(ISAFFieldAttributeEnum.SAFIsWriteOnRead) = True
        End With
        l_fs.Add(l_f)

        l_f = l_fs.newField()
        With l_f
            .Name = "PENSIONINSURANCE"
            .FType = SAFDataType.SAFCurrency
            .Attributes(ISAFFieldAttributeEnum.SAFIsWriteOnRead) = True
        End With
        l_fs.Add(l_f)

        l_f = l_fs.newField()
        With l_f
            .Name = "PENSIONINSURANCEBASE"
            .FType = SAFDataType.SAFCurrency
            .Attributes(ISAFFieldAttributeEnum.SAFIsWriteOnRead) = True
        End With
        l_fs.Add(l_f)

        l_f = l_fs.newField()
        With l_f
            .Name = "PENSIONINSURANCEREF"
            .FType = SAFDataType.SAFCurrency
            .Attributes(ISAFFieldAttributeEnum.SAFIsWriteOnRead) = True
        End With
        l_fs.Add(l_f)

        l_f = l_fs.newField()
        With l_f
            .Name = "SOCIALSPAYMENT"
            .FType = SAFDataType.SAFCurrency
            .Attributes(ISAFFieldAttributeEnum.SAFIsWriteOnRead) = True
        End With
        l_fs.Add(l_f)

        l_f = l_fs.newField()
        With l_f
            .Name = "SOCIALSPAYMENTBASE"
            .FType = SAFDataType.SAFCurrency
            .Attributes(ISAFFieldAttributeEnum.SAFIsWriteOnRead) = True
        End With
        l_fs.Add(l_f)

        l_f = l_fs.newField()
        With l_f
            .Name = "SOCIALSPAYMENTREF"
            .FType = SAFDataType.SAFCurrency
            .Attributes(ISAFFieldAttributeEnum.SAFIsWriteOnRead) = True
        End With
        l_fs.Add(l_f)

        l_f = l_fs.newField()
        With l_f
            .Name = "TAXFREEAMOUNT"
            .FType = SAFDataType.SAFCurrency
            .Attributes(ISAFFieldAttributeEnum.SAFIsWriteOnRead) = True
        End With
        l_fs.Add(l_f)

        l_f = l_fs.newField()
        With l_f
            .Name = "TAXFREEAMOUNTBASE"
            .FType = SAFDataType.SAFCurrency
            .Attributes(ISAFFieldAttributeEnum.SAFIsWriteOnRead) = True
        End With
        l_fs.Add(l_f)

        l_f = l_fs.newField()
        With l_f
            .Name = "TAXFREEAMOUNTREF"
            .FType = SAFDataType.SAFCurrency
            .Attributes(ISAFFieldAttributeEnum.SAFIsWriteOnRead) = True
        End With
        l_fs.Add(l_f)

        l_f = l_fs.newField()
        With l_f
            .Name = "UNEMPLINSURANCE"
            .FType = SAFDataType.SAFCurrency
            .Attributes(ISAFFieldAttributeEnum.SAFIsWriteOnRead) = True
        End With
        l_fs.Add(l_f)

        l_f = l_fs.newField()
        With l_f
            .Name = "UNEMPLINSURANCEBASE"
            .FType = SAFDataType.SAFCurrency
            .Attributes(ISAFFieldAttributeEnum.SAFIsWriteOnRead) = True
        End With
        l_fs.Add(l_f)

        l_f = l_fs.newField()
        With l_f
            .Name = "UNEMPLINSURANCEREF"
            .FType = SAFDataType.SAFCurrency
            .Attributes(ISAFFieldAttributeEnum.SAFIsWriteOnRead) = True
        End With
        l_fs.Add(l_f)

        l_f = l_fs.newField()
        With l_f
            .Name = "UNIONTAX"
            .FType = SAFDataType.SAFCurrency
            .Attributes(ISAFFieldAttributeEnum.SAFIsWriteOnRead) = True
        End With
        l_fs.Add(l_f)

        l_f = l_fs.newField()
        With l_f
            .Name = "UNIONTAXBASE"
            .FType = SAFDataType.SAFCurrency
            .Attributes(ISAFFieldAttributeEnum.SAFIsWriteOnRead) = True
        End With
        l_fs.Add(l_f)

        l_f = l_fs.newField()
        With l_f
            .Name = "UNIONTAXREF"
            .FType = SAFDataType.SAFCurrency
            .Attributes(ISAFFieldAttributeEnum.SAFIsWriteOnRead) = True
        End With
        l_fs.Add(l_f)

        ' The three foreign keys are read-only and fixed, and each carries a DuplicateIndex, so
        ' many rows may hold the same key value. Each index reappears by name in
        ' Attributes(SAFGetAll), so a new key of this kind needs an entry in both places.
        l_f = l_fs.newField()
        With l_f
            .Name = "IDWPPAYOUT"
            .FType = SAFDataType.SAFLong
            .Attributes(ISAFFieldAttributeEnum.SAFIsReadOnly) = True
            .Attributes(ISAFFieldAttributeEnum.SAFIsFixed) = True
            .IndexType = IndexTypeEnum.DuplicateIndex
        End With
        l_fs.Add(l_f)

        l_f = l_fs.newField()
        With l_f
            .Name = "IDWDOCUMENT"
            .FType = SAFDataType.SAFLong
            .Attributes(ISAFFieldAttributeEnum.SAFIsReadOnly) = True
            .Attributes(ISAFFieldAttributeEnum.SAFIsFixed) = True
            .IndexType = IndexTypeEnum.DuplicateIndex
        End With
        l_fs.Add(l_f)

        l_f = l_fs.newField()
        With l_f
            .Name = "IDWRPERSON"
            .FType = SAFDataType.SAFLong
            .Attributes(ISAFFieldAttributeEnum.SAFIsReadOnly) = True
            .Attributes(ISAFFieldAttributeEnum.SAFIsFixed) = True
            .IndexType = IndexTypeEnum.DuplicateIndex
        End With
        l_fs.Add(l_f)

        ' Link fields hold an object rather than a value. Here LinkQuery and LinkProperty both
        ' name ID on the WPPAYOUT side, and LinkProperty's Value names this row's IDWPPAYOUT
        ' column, tying the link to that key.
        l_f = l_fs.newField()
        With l_f
            .Name = "WPPAYOUT"
            .FType = SAFDataType.SAFObject
            .LinkObject = "WPPAYOUT"
            .LinkAttributes = LinkAttributeEnum.SAFFollowLink
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDWPPAYOUT"
            End With
        End With
        l_fs.Add(l_f)

        ' Unlike the other two links, this one matches on IDREF rather than ID. The name appears
        ' in both LinkQuery and LinkProperty, so the two must change together.
        l_f = l_fs.newField()
        With l_f
            .Name = "WDOCUMENT"
            .FType = SAFDataType.SAFObject
            .LinkObject = "WDOCUMENT"
            .LinkAttributes = LinkAttributeEnum.SAFFollowLink
            .LinkQuery = "IDREF=<?>"
            With .LinkProperty
                .Name = "IDREF"
                .Value = "IDWDOCUMENT"
            End With
        End With
        l_fs.Add(l_f)

        ' Same pattern as WPPAYOUT, tied to IDWRPERSON. Of the fields defined here only these
        ' three are SAFObject-typed, so they are the ones the Field setter's dotted-path branch
        ' can step into.
        l_f = l_fs.newField()
        With l_f
            .Name = "WRPERSON"
            .FType = SAFDataType.SAFObject
            .LinkObject = "WRPERSON"
            .LinkAttributes = LinkAttributeEnum.SAFFollowLink
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDWRPERSON"
            End With
        End With
        l_fs.Add(l_f)

        ' The base query is set after the schema exists, and the SELECT * relies on the table's
        ' column names matching the fields defined above.
        mData.Query = "SELECT * FROM WPPAYOUTROW"

    End Sub

    #Region " ISAFObject implementation "

    ''' <summary>
    ''' Fixed type name reported to callers; it is a separate string from the ProgId registered for
    ''' COM.
    ''' </summary>
    Private ReadOnly Property ISAFObject_SAFType() As String Implements ISAFObject.SAFType
        Get
            ISAFObject_SAFType = "WPPayoutRow"
        End Get
    End Property

    ''' <summary>
    ''' Init and the navigation, editing and lookup members below forward straight to mData and
    ''' return its result unchanged. Their behaviour on empty sets, missing records or failures is
    ''' therefore that of the inner object.
    ''' </summary>
    Private Function ISAFObject_Init() As Boolean Implements ISAFObject.Init
        ISAFObject_Init = mData.Init()
    End Function

    Private Function ISAFObject_AddNew() As Boolean Implements ISAFObject.AddNew
        ISAFObject_AddNew = mData.AddNew
    End Function

    Private Function ISAFObject_Update() As Boolean Implements ISAFObject.Update
        ISAFObject_Update = mData.Update
    End Function

    Private Function ISAFObject_CancelUpdate() As Boolean Implements ISAFObject.CancelUpdate
        ISAFObject_CancelUpdate = mData.CancelUpdate
    End Function

    Private Function ISAFObject_Delete() As Boolean Implements ISAFObject.Delete
        ISAFObject_Delete = mData.Delete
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

    ''' <summary>
    ''' These defaults (member query on, not deep, not local) are what the inner object receives
    ''' when a caller omits the arguments.
    ''' </summary>
    Private Function ISAFObject_Requery(Optional ByVal memberQuery As Boolean = True, Optional ByVal deep As Boolean = False, Optional ByVal localQuery As Boolean = False) As Boolean Implements ISAFObject.Requery
        ISAFObject_Requery = mData.Requery(memberQuery, deep, localQuery)
    End Function

    Private Function ISAFObject_Find(ByVal vFind As String, Optional ByVal direction As SAFFindDirectionEnum = SAFFindDirectionEnum.SAFFindCurrent) As Boolean Implements ISAFObject.Find
        ISAFObject_Find = mData.Find(vFind, direction)
    End Function

    ''' <summary>
    ''' Changes the structure on the inner object only; this wrapper does not run InitFields again
    ''' afterwards.
    ''' </summary>
    Private Function ISAFObject_ChangeStructure(ByVal newFields As ISAFFields) As Boolean Implements ISAFObject.ChangeStructure
        ISAFObject_ChangeStructure = mData.ChangeStructure(newFields)
    End Function

    Private ReadOnly Property ISAFObject_LinkProperty() As ISAFProperty Implements ISAFObject.LinkProperty
        Get
            ISAFObject_LinkProperty = mData.LinkProperty
        End Get
    End Property

    ''' <summary>
    ''' rows = -1 and the other defaults are forwarded as they are, so their meaning is decided by
    ''' the inner object.
    ''' </summary>
    Private Function ISAFObject_GetRows(Optional ByVal rows As Integer = -1, Optional ByVal start As Object = Nothing, Optional ByVal fields As Object = Nothing, Optional ByVal includeBookmarks As Boolean = True) As Object Implements ISAFObject.GetRows
        ISAFObject_GetRows = mData.GetRows(rows, start, fields, includeBookmarks)
    End Function

    Private ReadOnly Property ISAFObject_Fields() As ISAFFields Implements ISAFObject.Fields
        Get
            ISAFObject_Fields = mData.Fields()
        End Get
    End Property

    ''' <summary>
    ''' Routes the let-style assignment through the Field property, so both forms of assignment
    ''' share one code path.
    ''' </summary>
    Private Sub ISAFObject_let_Field(ByVal pIndex As String, ByVal pValue As Object) Implements ISAFObject.let_Field
        ISAFObject_Field(pIndex) = pValue
    End Sub

    ''' <summary>
    ''' Reads go straight to the inner object without any path splitting. Writes choose between
    ''' object assignment, a dotted path into a linked object, and a plain value.
    ''' </summary>
    Private Property ISAFObject_Field(ByVal pIndex As String) As Object Implements ISAFObject.Field
        Get
            ISAFObject_Field = mData.Field(pIndex)
        End Get
        Set(ByVal value As Object)
            ' IsReference is True for every reference type, strings included, so strings are
            ' excluded explicitly and treated as values; only real objects take the
            ' property-assignment route.
            If IsReference(value) AndAlso Not TypeOf value Is String Then
                mData.Field(pIndex) = value
            Else
                ' A dot marks a path: the part before the first dot names a field of this row that
                ' holds a linked object, and the rest is set on that object. Example: in
                ' "WRPERSON.NAME" the dot is at 9, Left gives "WRPERSON" and Mid from 10 gives
                ' "NAME". A longer rest such as "A.B" after the first dot is passed on whole to
                ' the linked object's Field.
                If InStr(1, pIndex, ".") > 0 Then
                    ' Both follow-link attributes are switched on before the link field is read,
                    ' and nothing here switches them off again, so they stay in effect on mData
                    ' for later operations.
                    mData.let_Attributes(ISAFObjectAttributeEnum.SAFFieldsFollowLink Or ISAFObjectAttributeEnum.SAFReadFollowLink, True)
                    Dim idx As Integer = InStr(1, pIndex, ".")
                    ' Nothing checks this value: a field value that is not an ISAFObject fails the
                    ' conversion, and Nothing fails on the next line.
                    Dim l_obj As ISAFObject = mData.Field(Left(pIndex, idx - 1))
                    l_obj.Field(Mid(pIndex, idx + 1)) = value
                Else
                    ' Plain values whose name has no dot use the inner object's let form directly.
                    mData.let_Field(pIndex, value)
                End If
            End If
        End Set
    End Property

    Private Property ISAFObject_Order() As String Implements ISAFObject.Order
        Get
            ISAFObject_Order = mData.Order
        End Get
        Set(ByVal value As String)
            mData.Order = value
        End Set
    End Property

    Private Property ISAFObject_Filter() As String Implements ISAFObject.Filter
        Get
            ISAFObject_Filter = mData.Filter
        End Get
        Set(ByVal value As String)
            mData.Filter = value
        End Set
    End Property

    ''' <summary>
    ''' Setting Query replaces the base query that InitFields put on the inner object.
    ''' </summary>
    Private Property ISAFObject_Query() As String Implements ISAFObject.Query
        Get
            ISAFObject_Query = mData.Query
        End Get
        Set(ByVal value As String)
            mData.Query = value
        End Set
    End Property

    Private ReadOnly Property ISAFObject_BOF() As Boolean Implements ISAFObject.BOF
        Get
            ISAFObject_BOF = mData.BOF
        End Get
    End Property

    Private ReadOnly Property ISAFObject_EOF() As Boolean Implements ISAFObject.EOF
        Get
            Return mData.EOF
        End Get
    End Property

    ''' <summary>
    ''' Returns the inner object's validity. On failure, the inner long error text is copied into
    ''' mErrorDescription, so Attributes(SAFErrorLongDescription) on this wrapper returns it. A
    ''' valid result gives True whether or not the position is at EOF.
    ''' </summary>
    Private ReadOnly Property ISAFObject_IsValid() As Boolean Implements ISAFObject.IsValid
        Get
            ISAFObject_IsValid = mData.IsValid
            If Not ISAFObject_IsValid Then
                mErrorDescription = mData.Attributes(ISAFObjectAttributeEnum.SAFErrorLongDescription)
                Return False
            End If
            If mData.EOF Then
                Return True
            End If
            Return ISAFObject_IsValid
        End Get
    End Property

    Private Property ISAFObject_Bookmark() As Object Implements ISAFObject.Bookmark
        Get
            Return mData.Bookmark
        End Get
        Set(ByVal value As Object)
            mData.Bookmark = value
        End Set
    End Property

    ''' <summary>
    ''' Let-style counterpart of the Attributes setter, routed through the property so that both
    ''' forms share the same logic.
    ''' </summary>
    Private Sub ISAFObject_let_Attributes(ByVal pIndex As ISAFObjectAttributeEnum, ByVal pValue As Object) Implements ISAFObject.let_Attributes
        ISAFObject_Attributes(pIndex) = pValue
    End Sub

    ''' <summary>
    ''' Answers four attributes itself and forwards the rest. SAFErrorLongDescription comes from
    ''' this wrapper's stored text, not from the inner object.
    ''' </summary>
    Private Property ISAFObject_Attributes(ByVal index As ISAFObjectAttributeEnum) As Object Implements ISAFObject.Attributes
        Get
            Dim l_params As ISAFParams

            Select Case index
                ' Builds a fresh params object on every call that describes the indexes: ID as
                ' clustered and primary, and one named index per foreign key column with that
                ' column as Field_1. The names I_WPPayoutRow_<column> correspond to the
                ' DuplicateIndex fields from InitFields.
                Case ISAFObjectAttributeEnum.SAFGetAll
                    l_params = mSAFConnect.Parent.newISAFParams
                    SAFServFunctions.ParamsValue(l_params, "Clustered") = "ID"
                    SAFServFunctions.ParamsValue(l_params, "Primary") = "ID"
                    SAFServFunctions.ParamsValue(l_params, "I_WPPayoutRow_IDWPPAYOUT", "Field_1") = "IDWPPAYOUT"
                    SAFServFunctions.ParamsValue(l_params, "I_WPPayoutRow_IDWDOCUMENT", "Field_1") = "IDWDOCUMENT"
                    SAFServFunctions.ParamsValue(l_params, "I_WPPayoutRow_IDWRPERSON", "Field_1") = "IDWRPERSON"
                    Return l_params
                Case ISAFObjectAttributeEnum.SAFErrorLongDescription
                    Return mErrorDescription
                ' This object always reports itself as neither get-only nor locked, whatever the
                ' inner object holds for those attributes.
                Case ISAFObjectAttributeEnum.SAFgetOnly
                    Return False
                Case ISAFObjectAttributeEnum.SAFIsLocked
                    Return False
                Case Else
                    Return mData.Attributes(index)
            End Select
        End Get
        Set(ByVal value As Object)
            ' Same split as the Field setter: objects other than strings use property assignment,
            ' and everything else uses the let form. Values set here go to mData, so the four
            ' attributes answered above keep their fixed answers even after being set.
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
    ''' Must be assigned before anything else is used. The first assignment creates the inner object
    ''' from the connection, makes this wrapper its parent, hands on the connection and builds the
    ''' schema; InitFields comes last because it works on mData's fields. Later assignments only
    ''' replace mSAFConnect here, while the inner object keeps the connection it was given first and
    ''' its schema stays as built.
    ''' </summary>
    Private Property ISAFObject_SAFConnect() As ISAFConnect Implements ISAFObject.SAFConnect
        Get
            Return mSAFConnect
        End Get
        Set(ByVal value As ISAFConnect)
            mSAFConnect = value
            If Not mData Is Nothing Then Exit Property
            mData = mSAFConnect.GetISAFObjectImpl
            ' With this wrapper as its parent, the inner object refers back to the WPPayoutRow
            ' instance rather than to itself.
            mData.Parent = Me
            mData.SAFConnect = mSAFConnect
            InitFields()
        End Set
    End Property

    ''' <summary>
    ''' Stored only so callers can read it back; nothing in this class reads mParent or passes it to
    ''' mData.
    ''' </summary>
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
