Imports System.Runtime.InteropServices.Marshal
Imports Microsoft.VisualBasic

Imports Mellaria.SAF.SAFParser
Imports Mellaria.SAF.SAFServFunctions

Imports Mellaria.SAF.SAFTypeLibNET

Partial Public Class WDAccount
    Implements ISAFObject

#Region " WorkerDocument Constructor "

''' <summary>
''' Builds the whole field layout of this document kind. The order is: pay-run selection fields
''' (BEGINDATE to WRPERSONIDS), general document data (SYS_FLAGS to TS), the keys for this kind
''' (IDWRPERSON to IDREF), then the links that use them, then the shared document keys and their
''' links. The two queries are set last.
''' </summary>
Private Sub InitFields()
    ' One variable holds each new field in turn. Every newField result is passed to .Add before c
    ' is reassigned, otherwise that field would be dropped.
    Dim c As ISAFField

    ' Every step up to the last Add runs inside this With. A leading dot outside a nested With c
    ' therefore binds to mData.Fields. mData must already be set when InitFields runs, because a
    ' Nothing value would make the Clear call throw before any field is added.
    With mData.Fields

        ' Clearing before any Add means a repeated call rebuilds the layout instead of appending a
        ' second copy of every field.
        .Clear()

        c = .newField()
        ' Inside this nested With, a leading dot means c, not the collection. Name, FType, Size,
        ' DefaultValue, Attributes, IndexType and the link settings all land on the field being
        ' built, which reaches the collection only through the Add after End With.
        With c

            ' ID is the value paired with every inward link below whose LinkProperty.Value is
            ' "ID". Those links are the ones whose LinkQuery names a column of the other object,
            ' such as IDGDOCUMENT or IDDOC.
            .Name = "ID"
            ' ID is typed LONG, like every key below whose name begins with ID. Among the keys,
            ' only REFTYPE uses another type.
            .FType = SAFDataType.SAFLONGDataType
            ' ID has no IndexType, unlike IDREF, whose IndexType is SAFIsPrimaryKey. No field in
            ' this method sets both SAFIsPrimaryKey and SAFIsMandatory; each field uses one or the
            ' other, or neither.
            .Attributes(ISAFFieldAttributeEnum.SAFIsPrimaryKey) = True
            ' The pairing of SAFIsPrimaryKey with SAFDontSave seen on ID appears again on
            ' SYS_FLAGS, DOCGUID, REXCHANGERATE, REXCHANGERATEREF and TS in the general block.
            .Attributes(ISAFFieldAttributeEnum.SAFDontSave) = True
        End With

        ' This Add sits outside the With c block, so its leading dot binds to mData.Fields. Moved
        ' inside the inner With, it would bind to c instead, and the field would not be added to
        ' the collection. Every block below keeps the same placement.
        .Add(c)

        c = .newField()
        With c

            ' BEGINDATE and ENDDATE bound the pay period. Both are mandatory; neither this method
            ' nor the field settings relate one date to the other.
            .Name = "BEGINDATE"
            ' BEGINDATE is the first of the eleven pay-run selection fields. All eleven are
            ' SAFIsMandatory, and none of them carries SAFDontSave, a key flag or an IndexType.
            .FType = SAFDataType.SAFDATEDataType
            .Attributes(ISAFFieldAttributeEnum.SAFIsMandatory) = True
        End With

        .Add(c)

        c = .newField()
        With c

            ' ENDDATE, BEGINDATE and PAYOUTDATE are the three DATE fields of the pay-run block.
            ' Each is set up the same way, with only the Name differing, so copying one block for
            ' a new date means changing just the Name.
            .Name = "ENDDATE"
            .FType = SAFDataType.SAFDATEDataType
            .Attributes(ISAFFieldAttributeEnum.SAFIsMandatory) = True
        End With

        .Add(c)

        c = .newField()
        With c

            ' EREMPLOYEECATIDS is unsized TEXT, like the four WR...IDS selections below.
            .Name = "EREMPLOYEECATIDS"
            ' Every STRING field in this method sets a Size, and no TEXT field does. The pay-run
            ' block holds six TEXT fields whose names end in IDS: EREMPLOYEECATIDS and five that
            ' start with WR.
            .FType = SAFDataType.SAFTEXTDataType
            .Attributes(ISAFFieldAttributeEnum.SAFIsMandatory) = True
        End With

        .Add(c)

        c = .newField()
        With c

            ' FILESOURCE is the only STRING field here sized 512. Longer values exceed the
            ' declared Size.
            .Name = "FILESOURCE"
            .FType = SAFDataType.SAFSTRINGDataType
            ' 512 is the largest Size in the method; the next largest are EXTERNALID and
            ' SOURCEDOCNO at 127. For example, a 600-character source text would be 88 characters
            ' over this Size.
            .Size = 512
            ' FILESOURCE is the only field of the pay-run block with a Size, because every other
            ' field there is DATE, BOOL or TEXT.
            .Attributes(ISAFFieldAttributeEnum.SAFIsMandatory) = True
        End With

        .Add(c)

        c = .newField()
        With c

            ' PARTIALPAYOUT is a mandatory flag stored beside PAYOUTDATE. Both belong to the
            ' pay-run block that has no SAFDontSave.
            .Name = "PARTIALPAYOUT"
            ' PARTIALPAYOUT is the only BOOL field of the pay-run block. The general block's four
            ' BOOL fields differ from it by also carrying SAFDontSave.
            .FType = SAFDataType.SAFBOOLDataType
            .Attributes(ISAFFieldAttributeEnum.SAFIsMandatory) = True
        End With

        .Add(c)

        c = .newField()
        With c

            ' Nothing in this method ties PAYOUTDATE to the BEGINDATE to ENDDATE period. All three
            ' are plain mandatory DATE fields.
            .Name = "PAYOUTDATE"
            .FType = SAFDataType.SAFDATEDataType
            .Attributes(ISAFFieldAttributeEnum.SAFIsMandatory) = True
        End With

        .Add(c)

        c = .newField()
        With c

            ' The account, holdback and person selections are unsized TEXT fields, not sized
            ' STRING fields. They are not capped the way FILESOURCE and DOCNAME are.
            .Name = "WRPAYACCOUNTCATIDS"
            .FType = SAFDataType.SAFTEXTDataType
            .Attributes(ISAFFieldAttributeEnum.SAFIsMandatory) = True
        End With

        .Add(c)

        c = .newField()
        With c

            ' WRPAYACCOUNTIDS pairs by name with WRPAYACCOUNTCATIDS just above, as
            ' WRPAYHOLDBACKIDS pairs with WRPAYHOLDBACKCATIDS. The four blocks are configured
            ' identically, so only the Name tells them apart, and a copied block needs only its
            ' Name changed.
            .Name = "WRPAYACCOUNTIDS"
            .FType = SAFDataType.SAFTEXTDataType
            .Attributes(ISAFFieldAttributeEnum.SAFIsMandatory) = True
        End With

        .Add(c)

        c = .newField()
        With c

            .Name = "WRPAYHOLDBACKCATIDS"
            .FType = SAFDataType.SAFTEXTDataType
            .Attributes(ISAFFieldAttributeEnum.SAFIsMandatory) = True
        End With

        .Add(c)

        c = .newField()
        With c

            .Name = "WRPAYHOLDBACKIDS"
            .FType = SAFDataType.SAFTEXTDataType
            .Attributes(ISAFFieldAttributeEnum.SAFIsMandatory) = True
        End With

        .Add(c)

        c = .newField()
        With c

            ' WRPERSONIDS is the last pay-run field before the general block. No link in this
            ' method names any of the eleven pay-run fields in LinkProperty.Value, so reordering
            ' or renaming them does not disturb any link.
            .Name = "WRPERSONIDS"
            .FType = SAFDataType.SAFTEXTDataType
            .Attributes(ISAFFieldAttributeEnum.SAFIsMandatory) = True
        End With

        .Add(c)

        c = .newField()
        With c

            ' From SYS_FLAGS through TS, every field carries SAFDontSave. That sets this general
            ' document block apart from the pay-run selection fields above it.
            .Name = "SYS_FLAGS"
            ' SYS_FLAGS is the only INT field. Every other whole-number field, including DOCNO and
            ' all the ID-prefixed keys, is LONG.
            .FType = SAFDataType.SAFINTDataType
            ' SYS_FLAGS is one of five general fields that take SAFIsPrimaryKey in place of
            ' SAFIsMandatory; the others are DOCGUID, REXCHANGERATE, REXCHANGERATEREF and TS. The
            ' remaining twenty-nine fields of the block are mandatory.
            .Attributes(ISAFFieldAttributeEnum.SAFIsPrimaryKey) = True
            .Attributes(ISAFFieldAttributeEnum.SAFDontSave) = True
        End With

        .Add(c)

        c = .newField()
        With c

            ' Amounts come in triples of plain, BASE and REF columns (APPROXDIFFERENCE, TAXAMOUNT,
            ' TOTALAMOUNT), all decimal. Adding an amount in the same style takes all three.
            .Name = "APPROXDIFFERENCE"
            ' As in every amount triple, APPROXDIFFERENCE and its BASE and REF columns are added
            ' one after another in the order plain, BASE, REF, with identical type and flags. Only
            ' the name suffix separates the three blocks.
            .FType = SAFDataType.SAFDECIMALDataType
            .Attributes(ISAFFieldAttributeEnum.SAFIsMandatory) = True
            .Attributes(ISAFFieldAttributeEnum.SAFDontSave) = True
        End With

        .Add(c)

        c = .newField()
        With c

            .Name = "APPROXDIFFERENCEBASE"
            .FType = SAFDataType.SAFDECIMALDataType
            .Attributes(ISAFFieldAttributeEnum.SAFIsMandatory) = True
            .Attributes(ISAFFieldAttributeEnum.SAFDontSave) = True
        End With

        .Add(c)

        c = .newField()
        With c

            .Name = "APPROXDIFFERENCEREF"
            .FType = SAFDataType.SAFDECIMALDataType
            .Attributes(ISAFFieldAttributeEnum.SAFIsMandatory) = True
            .Attributes(ISAFFieldAttributeEnum.SAFDontSave) = True
        End With

        .Add(c)

        c = .newField()
        With c

            ' BOOKSTATE is sized 2 but its default "N" is one character, so the default fits. A
            ' Size below 1 would cut it.
            .Name = "BOOKSTATE"
            ' BOOKSTATE is the only field in the method that sets a DefaultValue. Every other
            ' field, mandatory or not, is left without one.
            .FType = SAFDataType.SAFSTRINGDataType
            .Size = 2
            .DefaultValue = "N"
            .Attributes(ISAFFieldAttributeEnum.SAFIsMandatory) = True
            .Attributes(ISAFFieldAttributeEnum.SAFDontSave) = True
        End With

        .Add(c)

        c = .newField()
        With c

            ' The indexed general fields are DEALDATE, DOCDATE, DOCGUID, DOCNAME, REFERENCENO and
            ' SOURCEDOCNO. The other scalar fields of this block have no IndexType set.
            .Name = "DEALDATE"
            .FType = SAFDataType.SAFDATEDataType
            .Attributes(ISAFFieldAttributeEnum.SAFIsMandatory) = True
            .Attributes(ISAFFieldAttributeEnum.SAFDontSave) = True
        ' Besides TS, the general block has three DATE fields. DEALDATE and DOCDATE take
        ' SAFIsIndex, while PROMPTDATE has no IndexType.
        .IndexType = IndexTypeEnum.SAFIsIndex
        End With

        .Add(c)

        c = .newField()
        With c

            ' DEALSTATE and DOCSTATE below are single-character STRING fields. A code longer than
            ' one character exceeds their Size.
            .Name = "DEALSTATE"
            .FType = SAFDataType.SAFSTRINGDataType
            ' With Size 1 here and Size 2 on BOOKSTATE, a two-character state code would fit
            ' BOOKSTATE but not DEALSTATE or DOCSTATE.
            .Size = 1
            .Attributes(ISAFFieldAttributeEnum.SAFIsMandatory) = True
            .Attributes(ISAFFieldAttributeEnum.SAFDontSave) = True
        End With

        .Add(c)

        c = .newField()
        With c

            .Name = "DESCRIPTION"
            ' DESCRIPTION and EXPLANATION are the only TEXT fields of the general block, so
            ' neither is capped by a Size, unlike REFERENCENO or DOCNAME at 20.
            .FType = SAFDataType.SAFTEXTDataType
            .Attributes(ISAFFieldAttributeEnum.SAFIsMandatory) = True
            .Attributes(ISAFFieldAttributeEnum.SAFDontSave) = True
        End With

        .Add(c)

        c = .newField()
        With c

            .Name = "DOCDATE"
            .FType = SAFDataType.SAFDATEDataType
            .Attributes(ISAFFieldAttributeEnum.SAFIsMandatory) = True
            .Attributes(ISAFFieldAttributeEnum.SAFDontSave) = True
        .IndexType = IndexTypeEnum.SAFIsIndex
        End With

        .Add(c)

        c = .newField()
        With c

            ' DOCGUID is the only GUID field. It carries SAFIsPrimaryKey and an index.
            .Name = "DOCGUID"
            .FType = SAFDataType.SAFGUIDDataType
            ' Of the five general fields flagged SAFIsPrimaryKey, DOCGUID is the only one that
            ' also has an IndexType.
            .Attributes(ISAFFieldAttributeEnum.SAFIsPrimaryKey) = True
            .Attributes(ISAFFieldAttributeEnum.SAFDontSave) = True
        .IndexType = IndexTypeEnum.SAFIsIndex
        End With

        .Add(c)

        c = .newField()
        With c

            ' DOCNAME is indexed and is the column the read query filters on. Its Size of 20 caps
            ' the kind name stored there.
            .Name = "DOCNAME"
            .FType = SAFDataType.SAFSTRINGDataType
            .Size = 20
            .Attributes(ISAFFieldAttributeEnum.SAFIsMandatory) = True
            .Attributes(ISAFFieldAttributeEnum.SAFDontSave) = True
        .IndexType = IndexTypeEnum.SAFIsIndex
        End With

        .Add(c)

        c = .newField()
        With c

            .Name = "DOCNO"
            ' DOCNO is a mandatory LONG. Unlike ID, it carries no key flag and no index, so no
            ' link in this method pairs with it.
            .FType = SAFDataType.SAFLONGDataType
            .Attributes(ISAFFieldAttributeEnum.SAFIsMandatory) = True
            .Attributes(ISAFFieldAttributeEnum.SAFDontSave) = True
        End With

        .Add(c)

        c = .newField()
        With c

            .Name = "DOCSTATE"
            .FType = SAFDataType.SAFSTRINGDataType
            .Size = 1
            .Attributes(ISAFFieldAttributeEnum.SAFIsMandatory) = True
            .Attributes(ISAFFieldAttributeEnum.SAFDontSave) = True
        End With

        .Add(c)

        c = .newField()
        With c

            ' The exchange rates here and REXCHANGERATE/REXCHANGERATEREF below are DOUBLE fields,
            ' while the amounts beside them are DECIMAL fields.
            .Name = "EXCHANGERATE"
            ' EXCHANGERATE and EXCHANGERATEREF are SAFIsMandatory, while REXCHANGERATE and
            ' REXCHANGERATEREF further down carry SAFIsPrimaryKey instead. All four are DOUBLE.
            .FType = SAFDataType.SAFDOUBLEDataType
            .Attributes(ISAFFieldAttributeEnum.SAFIsMandatory) = True
            .Attributes(ISAFFieldAttributeEnum.SAFDontSave) = True
        End With

        .Add(c)

        c = .newField()
        With c

            .Name = "EXCHANGERATEREF"
            .FType = SAFDataType.SAFDOUBLEDataType
            .Attributes(ISAFFieldAttributeEnum.SAFIsMandatory) = True
            .Attributes(ISAFFieldAttributeEnum.SAFDontSave) = True
        End With

        .Add(c)

        c = .newField()
        With c

            .Name = "EXPLANATION"
            .FType = SAFDataType.SAFTEXTDataType
            .Attributes(ISAFFieldAttributeEnum.SAFIsMandatory) = True
            .Attributes(ISAFFieldAttributeEnum.SAFDontSave) = True
        End With

        .Add(c)

        c = .newField()
        With c

            ' EXTERNALID and SOURCEDOCNO are both unique, mandatory and sized 127. Only
            ' SOURCEDOCNO is also indexed.
            .Name = "EXTERNALID"
            .FType = SAFDataType.SAFSTRINGDataType
            .Size = 127
            ' EXTERNALID and SOURCEDOCNO are the only two fields in the method that set
            ' SAFIsUnique.
            .Attributes(ISAFFieldAttributeEnum.SAFIsUnique) = True
            .Attributes(ISAFFieldAttributeEnum.SAFIsMandatory) = True
            .Attributes(ISAFFieldAttributeEnum.SAFDontSave) = True
        End With

        .Add(c)

        c = .newField()
        With c

            .Name = "GROSS_NET"
            ' GROSS_NET, ISAPPROXIMATED, ISCERTIFIED and ISCHANGED are the four BOOL fields of the
            ' general block. All are mandatory and SAFDontSave, and only ISCERTIFIED adds a
            ' further attribute.
            .FType = SAFDataType.SAFBOOLDataType
            .Attributes(ISAFFieldAttributeEnum.SAFIsMandatory) = True
            .Attributes(ISAFFieldAttributeEnum.SAFDontSave) = True
        End With

        .Add(c)

        c = .newField()
        With c

            .Name = "ISAPPROXIMATED"
            .FType = SAFDataType.SAFBOOLDataType
            .Attributes(ISAFFieldAttributeEnum.SAFIsMandatory) = True
            .Attributes(ISAFFieldAttributeEnum.SAFDontSave) = True
        End With

        .Add(c)

        c = .newField()
        With c

            ' ISCERTIFIED is the only field flagged SAFIsExtIndex. It is set there before FType,
            ' unlike the other fields.
            .Name = "ISCERTIFIED"
            .Attributes(ISAFFieldAttributeEnum.SAFIsExtIndex) = True
            .FType = SAFDataType.SAFBOOLDataType
            .Attributes(ISAFFieldAttributeEnum.SAFIsMandatory) = True
            .Attributes(ISAFFieldAttributeEnum.SAFDontSave) = True
        End With

        .Add(c)

        c = .newField()
        With c

            .Name = "ISCHANGED"
            .FType = SAFDataType.SAFBOOLDataType
            .Attributes(ISAFFieldAttributeEnum.SAFIsMandatory) = True
            .Attributes(ISAFFieldAttributeEnum.SAFDontSave) = True
        End With

        .Add(c)

        c = .newField()
        With c

            .Name = "PENALTYPERCENT"
            ' PENALTYPERCENT is the only field typed SAFPERCENTDataType. It is not part of an
            ' amount triple, so it has no BASE or REF column beside it.
            .FType = SAFDataType.SAFPERCENTDataType
            .Attributes(ISAFFieldAttributeEnum.SAFIsMandatory) = True
            .Attributes(ISAFFieldAttributeEnum.SAFDontSave) = True
        End With

        .Add(c)

        c = .newField()
        With c

            .Name = "PROMPTDATE"
            .FType = SAFDataType.SAFDATEDataType
            .Attributes(ISAFFieldAttributeEnum.SAFIsMandatory) = True
            .Attributes(ISAFFieldAttributeEnum.SAFDontSave) = True
        End With

        .Add(c)

        c = .newField()
        With c

            .Name = "REFERENCENO"
            .FType = SAFDataType.SAFSTRINGDataType
            ' REFERENCENO shares Size 20 with DOCNAME and is indexed. A 25-character reference,
            ' for example, would be 5 characters over this Size.
            .Size = 20
            .Attributes(ISAFFieldAttributeEnum.SAFIsMandatory) = True
            .Attributes(ISAFFieldAttributeEnum.SAFDontSave) = True
        .IndexType = IndexTypeEnum.SAFIsIndex
        End With

        .Add(c)

        c = .newField()
        With c

            .Name = "REXCHANGERATE"
            .FType = SAFDataType.SAFDOUBLEDataType
            ' REXCHANGERATE and REXCHANGERATEREF mirror EXCHANGERATE and EXCHANGERATEREF by name
            ' and type, but take SAFIsPrimaryKey rather than SAFIsMandatory. Copying one pair's
            ' block to make the other would therefore carry the wrong flag.
            .Attributes(ISAFFieldAttributeEnum.SAFIsPrimaryKey) = True
            .Attributes(ISAFFieldAttributeEnum.SAFDontSave) = True
        End With

        .Add(c)

        c = .newField()
        With c

            .Name = "REXCHANGERATEREF"
            .FType = SAFDataType.SAFDOUBLEDataType
            .Attributes(ISAFFieldAttributeEnum.SAFIsPrimaryKey) = True
            .Attributes(ISAFFieldAttributeEnum.SAFDontSave) = True
        End With

        .Add(c)

        c = .newField()
        With c

            ' SOURCEDOCNO carries both SAFIsUnique and the SAFIsIndex index type.
            .Name = "SOURCEDOCNO"
            .FType = SAFDataType.SAFSTRINGDataType
            .Size = 127
            .Attributes(ISAFFieldAttributeEnum.SAFIsUnique) = True
            .Attributes(ISAFFieldAttributeEnum.SAFIsMandatory) = True
            .Attributes(ISAFFieldAttributeEnum.SAFDontSave) = True
        .IndexType = IndexTypeEnum.SAFIsIndex
        End With

        .Add(c)

        c = .newField()
        With c

            ' TAXAMOUNT opens the second amount triple, added in the same plain, BASE, REF order
            ' as APPROXDIFFERENCE.
            .Name = "TAXAMOUNT"
            .FType = SAFDataType.SAFDECIMALDataType
            .Attributes(ISAFFieldAttributeEnum.SAFIsMandatory) = True
            .Attributes(ISAFFieldAttributeEnum.SAFDontSave) = True
        End With

        .Add(c)

        c = .newField()
        With c

            .Name = "TAXAMOUNTBASE"
            .FType = SAFDataType.SAFDECIMALDataType
            .Attributes(ISAFFieldAttributeEnum.SAFIsMandatory) = True
            .Attributes(ISAFFieldAttributeEnum.SAFDontSave) = True
        End With

        .Add(c)

        c = .newField()
        With c

            .Name = "TAXAMOUNTREF"
            .FType = SAFDataType.SAFDECIMALDataType
            .Attributes(ISAFFieldAttributeEnum.SAFIsMandatory) = True
            .Attributes(ISAFFieldAttributeEnum.SAFDontSave) = True
        End With

        .Add(c)

        c = .newField()
        With c

            ' TOTALAMOUNT opens the last amount triple. Nothing in this method computes one amount
            ' from another, so TOTALAMOUNT, TAXAMOUNT and APPROXDIFFERENCE are only declared here.
            .Name = "TOTALAMOUNT"
            .FType = SAFDataType.SAFDECIMALDataType
            .Attributes(ISAFFieldAttributeEnum.SAFIsMandatory) = True
            .Attributes(ISAFFieldAttributeEnum.SAFDontSave) = True
        End With

        .Add(c)

        c = .newField()
        With c

            .Name = "TOTALAMOUNTBASE"
            .FType = SAFDataType.SAFDECIMALDataType
            .Attributes(ISAFFieldAttributeEnum.SAFIsMandatory) = True
            .Attributes(ISAFFieldAttributeEnum.SAFDontSave) = True
        End With

        .Add(c)

        c = .newField()
        With c

            .Name = "TOTALAMOUNTREF"
            .FType = SAFDataType.SAFDECIMALDataType
            .Attributes(ISAFFieldAttributeEnum.SAFIsMandatory) = True
            .Attributes(ISAFFieldAttributeEnum.SAFDontSave) = True
        End With

        .Add(c)

        c = .newField()
        With c

            ' TS is a DATE field flagged as a key and SAFDontSave, like ID.
            .Name = "TS"
            ' TS is the last general field and the last scalar field carrying SAFDontSave before
            ' the six keys of this kind, which drop that flag.
            .FType = SAFDataType.SAFDATEDataType
            .Attributes(ISAFFieldAttributeEnum.SAFIsPrimaryKey) = True
            .Attributes(ISAFFieldAttributeEnum.SAFDontSave) = True
        End With

        .Add(c)

        c = .newField()
        With c

            ' These six keys and the selection fields above are the only non-link fields without
            ' SAFDontSave. Every other scalar field, including ID, carries that flag. Each key has
            ' a matching link further down: WRPERSON, EXPENSEACCOUNT, INTERIMACCOUNT,
            ' PAYOUTDOCTYPE, PAYOUTDOCSERIES and GDOCUMENT/WDOCUMENTROW.
            .Name = "IDWRPERSON"
            ' IDWRPERSON begins the six keys of this kind. Each gets SAFIsPrimaryKey and
            ' SAFIsForeignKey without SAFIsMandatory, and all six carry an IndexType.
            .FType = SAFDataType.SAFLONGDataType
            .Attributes(ISAFFieldAttributeEnum.SAFIsPrimaryKey) = True
            .Attributes(ISAFFieldAttributeEnum.SAFIsForeignKey) = True
        .IndexType = IndexTypeEnum.SAFIsIndex
        End With

        .Add(c)

        c = .newField()
        With c

            ' IDEXPENSEACCOUNT and IDINTERIMACCOUNT both feed links to BRACCOUNT. Swapping their
            ' names in those links would swap which account each link reads.
            .Name = "IDEXPENSEACCOUNT"
            .FType = SAFDataType.SAFLONGDataType
            .Attributes(ISAFFieldAttributeEnum.SAFIsPrimaryKey) = True
            .Attributes(ISAFFieldAttributeEnum.SAFIsForeignKey) = True
        .IndexType = IndexTypeEnum.SAFIsIndex
        End With

        .Add(c)

        c = .newField()
        With c

            .Name = "IDINTERIMACCOUNT"
            .FType = SAFDataType.SAFLONGDataType
            .Attributes(ISAFFieldAttributeEnum.SAFIsPrimaryKey) = True
            .Attributes(ISAFFieldAttributeEnum.SAFIsForeignKey) = True
        .IndexType = IndexTypeEnum.SAFIsIndex
        End With

        .Add(c)

        c = .newField()
        With c

            ' IDPAYOUTDOCTYPE and IDPAYOUTDOCSERIES have counterparts in the shared block,
            ' IDGRDOCTYPE and IDGRDOCSERIES. Those carry SAFDontSave and no index, unlike these
            ' two.
            .Name = "IDPAYOUTDOCTYPE"
            .FType = SAFDataType.SAFLONGDataType
            .Attributes(ISAFFieldAttributeEnum.SAFIsPrimaryKey) = True
            .Attributes(ISAFFieldAttributeEnum.SAFIsForeignKey) = True
        .IndexType = IndexTypeEnum.SAFIsIndex
        End With

        .Add(c)

        c = .newField()
        With c

            .Name = "IDPAYOUTDOCSERIES"
            .FType = SAFDataType.SAFLONGDataType
            .Attributes(ISAFFieldAttributeEnum.SAFIsPrimaryKey) = True
            .Attributes(ISAFFieldAttributeEnum.SAFIsForeignKey) = True
        .IndexType = IndexTypeEnum.SAFIsIndex
        End With

        .Add(c)

        c = .newField()
        With c

            ' IDREF is the only key whose IndexType is SAFIsPrimaryKey; the other indexed keys use
            ' SAFIsIndex. GDOCUMENT and WDOCUMENTROW below pair with IDREF, not with ID, so those
            ' two links follow IDREF rather than this record's own ID.
            .Name = "IDREF"
            ' IDREF is the last field before the links and the only key field named by two links,
            ' GDOCUMENT and WDOCUMENTROW. Every other key is named by at most one link, while ID
            ' itself is named by fifteen.
            .FType = SAFDataType.SAFLONGDataType
            .Attributes(ISAFFieldAttributeEnum.SAFIsPrimaryKey) = True
            .Attributes(ISAFFieldAttributeEnum.SAFIsForeignKey) = True
        .IndexType = IndexTypeEnum.SAFIsPrimaryKey
        End With

        .Add(c)

        c = .newField()
        With c

            ' GDOCUMENT is the only field flagged SAFIsParentLink, and it is also the only link
            ' combining SAFLinkExtEdit with SAFLinkShowSelectEditor.
            .Name = "GDOCUMENT"
            ' GDOCUMENT is the first link field. Links are typed SAFOBJECTDataType, set no Size,
            ' and are described by LinkObject, LinkAttributes, LinkQuery and LinkProperty.
            .FType = SAFDataType.SAFOBJECTDataType
            .Attributes(ISAFFieldAttributeEnum.SAFIsParentLink) = True
            ' The three link flags are combined with Or into one value, so adding or removing a
            ' flag means editing this single expression. The order of the operands does not change
            ' the result.
            .LinkAttributes = LinkAttributeEnum.SAFLinkPrivate Or LinkAttributeEnum.SAFLinkExtEdit Or LinkAttributeEnum.SAFLinkShowSelectEditor
            ' In every link, LinkProperty.Name repeats the column to the left of <?> in LinkQuery,
            ' and LinkProperty.Value names a field of this object. Every Value used in this method
            ' names a field added earlier in the list, so keep the key field above its link when
            ' reordering.
            .LinkQuery = "ID=<?>"
            .LinkObject = "GDOCUMENT"

            ' The nested With .LinkProperty rebinds the leading dot to the link's property object.
            ' Name and Value below set that object, not the Name of the field c.
            With .LinkProperty
                .Name = "ID"
                .Value = "IDREF"
            End With

        End With

        .Add(c)

        c = .newField()
        With c

            .Name = "WRPERSON"
            .FType = SAFDataType.SAFOBJECTDataType
            .LinkObject = "WRPERSON"
            ' WRPERSON, like every other link whose query is ID=<?>, uses
            ' SAFLinkExtQueryIsProperty alone. GDOCUMENT is the only ID=<?> link that uses
            ' different flags.
            .LinkAttributes = LinkAttributeEnum.SAFLinkExtQueryIsProperty
            .LinkQuery = "ID=<?>"

            With .LinkProperty
                .Name = "ID"
                .Value = "IDWRPERSON"
            End With

        End With

        .Add(c)

        c = .newField()
        With c

            ' Rows are found by IDWDOCUMENT against IDREF, not ID. Code that creates rows for this
            ' document must fill IDWDOCUMENT from IDREF to keep them inside this link.
            .Name = "WDOCUMENTROW"
            .FType = SAFDataType.SAFOBJECTDataType
            .LinkObject = "WDOCUMENTROW"
            ' Within this kind's seven links, WDOCUMENTROW is the only one with SAFLinkCPI. It and
            ' DDSTOREDROW are the two links whose flags are SAFLinkPrivate,
            ' SAFLinkShowSelectEditor and SAFLinkCPI together.
            .LinkAttributes = LinkAttributeEnum.SAFLinkPrivate Or LinkAttributeEnum.SAFLinkShowSelectEditor Or LinkAttributeEnum.SAFLinkCPI
            .LinkQuery = "IDWDOCUMENT=<?>"

            With .LinkProperty
                .Name = "IDWDOCUMENT"
                .Value = "IDREF"
            End With

        End With

        .Add(c)

        c = .newField()
        With c

            ' EXPENSEACCOUNT, INTERIMACCOUNT and the final BRACCOUNT all point at BRACCOUNT. Only
            ' the key field named in LinkProperty.Value tells them apart, so a copied block must
            ' get its own key.
            .Name = "EXPENSEACCOUNT"
            .FType = SAFDataType.SAFOBJECTDataType
            .LinkObject = "BRACCOUNT"
            ' EXPENSEACCOUNT has the same flags and query shape as WRPERSON. Between these outward
            ' lookups, only the field Name, LinkObject and the key in Value differ.
            .LinkAttributes = LinkAttributeEnum.SAFLinkExtQueryIsProperty
            .LinkQuery = "ID=<?>"

            With .LinkProperty
                .Name = "ID"
                .Value = "IDEXPENSEACCOUNT"
            End With

        End With

        .Add(c)

        c = .newField()
        With c

            .Name = "INTERIMACCOUNT"
            .FType = SAFDataType.SAFOBJECTDataType
            ' INTERIMACCOUNT matches EXPENSEACCOUNT apart from its Name and its key. For example,
            ' copying EXPENSEACCOUNT and changing only the Name would leave both links reading the
            ' record behind IDEXPENSEACCOUNT.
            .LinkObject = "BRACCOUNT"
            .LinkAttributes = LinkAttributeEnum.SAFLinkExtQueryIsProperty
            .LinkQuery = "ID=<?>"

            With .LinkProperty
                .Name = "ID"
                .Value = "IDINTERIMACCOUNT"
            End With

        End With

        .Add(c)

        c = .newField()
        With c

            ' PAYOUTDOCTYPE and GRDOCTYPE both point at GRDOCTYPE, and PAYOUTDOCSERIES and
            ' GRDOCSERIES both at GRDOCSERIES. The pairs differ only by key: IDPAYOUTDOC... versus
            ' IDGRDOC....
            .Name = "PAYOUTDOCTYPE"
            .FType = SAFDataType.SAFOBJECTDataType
            ' IDPAYOUTDOCTYPE and IDGRDOCTYPE are separate fields, so PAYOUTDOCTYPE and the shared
            ' GRDOCTYPE link can resolve to different GRDOCTYPE records. The same holds for the
            ' two series links.
            .LinkObject = "GRDOCTYPE"
            .LinkAttributes = LinkAttributeEnum.SAFLinkExtQueryIsProperty
            .LinkQuery = "ID=<?>"

            With .LinkProperty
                .Name = "ID"
                .Value = "IDPAYOUTDOCTYPE"
            End With

        End With

        .Add(c)

        c = .newField()
        With c

            .Name = "PAYOUTDOCSERIES"
            .FType = SAFDataType.SAFOBJECTDataType
            .LinkObject = "GRDOCSERIES"
            .LinkAttributes = LinkAttributeEnum.SAFLinkExtQueryIsProperty
            .LinkQuery = "ID=<?>"

            With .LinkProperty
                .Name = "ID"
                .Value = "IDPAYOUTDOCSERIES"
            End With

        End With

        ' This Add closes the seven links of this kind, GDOCUMENT through PAYOUTDOCSERIES. None of
        ' the seven sets SAFDontSave, whereas all forty-three shared links after the shared keys
        ' do.
        .Add(c)

        c = .newField()
        With c

            ' From here, the shared document keys are flagged primary key, foreign key and
            ' SAFDontSave. Only IDPARTNER, IDGRCOMPANY, IDBRACCOUNT and REFTYPE also get an index.
            .Name = "IDPARTNERBACC"
            ' IDPARTNERBACC starts the twenty-nine shared keys. All are LONG except REFTYPE, and
            ' none is SAFIsMandatory.
            .FType = SAFDataType.SAFLONGDataType
            .Attributes(ISAFFieldAttributeEnum.SAFIsPrimaryKey) = True
            .Attributes(ISAFFieldAttributeEnum.SAFIsForeignKey) = True
            .Attributes(ISAFFieldAttributeEnum.SAFDontSave) = True
        End With

        .Add(c)

        c = .newField()
        With c

            .Name = "IDOWNERBACC"
            .FType = SAFDataType.SAFLONGDataType
            .Attributes(ISAFFieldAttributeEnum.SAFIsPrimaryKey) = True
            .Attributes(ISAFFieldAttributeEnum.SAFIsForeignKey) = True
            .Attributes(ISAFFieldAttributeEnum.SAFDontSave) = True
        End With

        .Add(c)

        c = .newField()
        With c

            ' The GRDOCSERIES and GRDOCTYPE links name IDGRDOCSERIES and IDGRDOCTYPE, not the
            ' payout keys of this kind.
            .Name = "IDGRDOCSERIES"
            .FType = SAFDataType.SAFLONGDataType
            .Attributes(ISAFFieldAttributeEnum.SAFIsPrimaryKey) = True
            .Attributes(ISAFFieldAttributeEnum.SAFIsForeignKey) = True
            .Attributes(ISAFFieldAttributeEnum.SAFDontSave) = True
        End With

        .Add(c)

        c = .newField()
        With c

            .Name = "IDGRDOCTYPE"
            .FType = SAFDataType.SAFLONGDataType
            .Attributes(ISAFFieldAttributeEnum.SAFIsPrimaryKey) = True
            .Attributes(ISAFFieldAttributeEnum.SAFIsForeignKey) = True
            .Attributes(ISAFFieldAttributeEnum.SAFDontSave) = True
        End With

        .Add(c)

        c = .newField()
        With c

            ' Register keys run 1 to 5 for both the GA and GB sets. Each number pairs with the
            ' same-numbered link object below.
            .Name = "IDGAREGISTER1"
            ' The ten register keys have identical settings, so each block differs only in the
            ' letter and digit of its Name. A new register key copied from one of them needs both
            ' changed.
            .FType = SAFDataType.SAFLONGDataType
            .Attributes(ISAFFieldAttributeEnum.SAFIsPrimaryKey) = True
            .Attributes(ISAFFieldAttributeEnum.SAFIsForeignKey) = True
            .Attributes(ISAFFieldAttributeEnum.SAFDontSave) = True
        End With

        .Add(c)

        c = .newField()
        With c

            .Name = "IDGAREGISTER2"
            .FType = SAFDataType.SAFLONGDataType
            .Attributes(ISAFFieldAttributeEnum.SAFIsPrimaryKey) = True
            .Attributes(ISAFFieldAttributeEnum.SAFIsForeignKey) = True
            .Attributes(ISAFFieldAttributeEnum.SAFDontSave) = True
        End With

        .Add(c)

        c = .newField()
        With c

            .Name = "IDGAREGISTER3"
            .FType = SAFDataType.SAFLONGDataType
            .Attributes(ISAFFieldAttributeEnum.SAFIsPrimaryKey) = True
            .Attributes(ISAFFieldAttributeEnum.SAFIsForeignKey) = True
            .Attributes(ISAFFieldAttributeEnum.SAFDontSave) = True
        End With

        .Add(c)

        c = .newField()
        With c

            .Name = "IDGAREGISTER4"
            .FType = SAFDataType.SAFLONGDataType
            .Attributes(ISAFFieldAttributeEnum.SAFIsPrimaryKey) = True
            .Attributes(ISAFFieldAttributeEnum.SAFIsForeignKey) = True
            .Attributes(ISAFFieldAttributeEnum.SAFDontSave) = True
        End With

        .Add(c)

        c = .newField()
        With c

            .Name = "IDGAREGISTER5"
            .FType = SAFDataType.SAFLONGDataType
            .Attributes(ISAFFieldAttributeEnum.SAFIsPrimaryKey) = True
            .Attributes(ISAFFieldAttributeEnum.SAFIsForeignKey) = True
            .Attributes(ISAFFieldAttributeEnum.SAFDontSave) = True
        End With

        .Add(c)

        c = .newField()
        With c

            .Name = "IDGBREGISTER1"
            .FType = SAFDataType.SAFLONGDataType
            .Attributes(ISAFFieldAttributeEnum.SAFIsPrimaryKey) = True
            .Attributes(ISAFFieldAttributeEnum.SAFIsForeignKey) = True
            .Attributes(ISAFFieldAttributeEnum.SAFDontSave) = True
        End With

        .Add(c)

        c = .newField()
        With c

            .Name = "IDGBREGISTER2"
            .FType = SAFDataType.SAFLONGDataType
            .Attributes(ISAFFieldAttributeEnum.SAFIsPrimaryKey) = True
            .Attributes(ISAFFieldAttributeEnum.SAFIsForeignKey) = True
            .Attributes(ISAFFieldAttributeEnum.SAFDontSave) = True
        End With

        .Add(c)

        c = .newField()
        With c

            .Name = "IDGBREGISTER3"
            .FType = SAFDataType.SAFLONGDataType
            .Attributes(ISAFFieldAttributeEnum.SAFIsPrimaryKey) = True
            .Attributes(ISAFFieldAttributeEnum.SAFIsForeignKey) = True
            .Attributes(ISAFFieldAttributeEnum.SAFDontSave) = True
        End With

        .Add(c)

        c = .newField()
        With c

            .Name = "IDGBREGISTER4"
            .FType = SAFDataType.SAFLONGDataType
            .Attributes(ISAFFieldAttributeEnum.SAFIsPrimaryKey) = True
            .Attributes(ISAFFieldAttributeEnum.SAFIsForeignKey) = True
            .Attributes(ISAFFieldAttributeEnum.SAFDontSave) = True
        End With

        .Add(c)

        c = .newField()
        With c

            .Name = "IDGBREGISTER5"
            .FType = SAFDataType.SAFLONGDataType
            .Attributes(ISAFFieldAttributeEnum.SAFIsPrimaryKey) = True
            .Attributes(ISAFFieldAttributeEnum.SAFIsForeignKey) = True
            .Attributes(ISAFFieldAttributeEnum.SAFDontSave) = True
        End With

        .Add(c)

        c = .newField()
        With c

            ' IDDRSTORE through IDGRCURRENCY each feed one outward lookup named the same without
            ' the ID prefix: DRSTORE, GRDEPARTMENT, GRPROJECT, GRTAX and GRCURRENCY.
            .Name = "IDDRSTORE"
            .FType = SAFDataType.SAFLONGDataType
            .Attributes(ISAFFieldAttributeEnum.SAFIsPrimaryKey) = True
            .Attributes(ISAFFieldAttributeEnum.SAFIsForeignKey) = True
            .Attributes(ISAFFieldAttributeEnum.SAFDontSave) = True
        End With

        .Add(c)

        c = .newField()
        With c

            .Name = "IDGRDEPARTMENT"
            .FType = SAFDataType.SAFLONGDataType
            .Attributes(ISAFFieldAttributeEnum.SAFIsPrimaryKey) = True
            .Attributes(ISAFFieldAttributeEnum.SAFIsForeignKey) = True
            .Attributes(ISAFFieldAttributeEnum.SAFDontSave) = True
        End With

        .Add(c)

        c = .newField()
        With c

            .Name = "IDGRPROJECT"
            .FType = SAFDataType.SAFLONGDataType
            .Attributes(ISAFFieldAttributeEnum.SAFIsPrimaryKey) = True
            .Attributes(ISAFFieldAttributeEnum.SAFIsForeignKey) = True
            .Attributes(ISAFFieldAttributeEnum.SAFDontSave) = True
        End With

        .Add(c)

        c = .newField()
        With c

            .Name = "IDGRTAX"
            .FType = SAFDataType.SAFLONGDataType
            .Attributes(ISAFFieldAttributeEnum.SAFIsPrimaryKey) = True
            .Attributes(ISAFFieldAttributeEnum.SAFIsForeignKey) = True
            .Attributes(ISAFFieldAttributeEnum.SAFDontSave) = True
        End With

        .Add(c)

        c = .newField()
        With c

            .Name = "IDGRCURRENCY"
            .FType = SAFDataType.SAFLONGDataType
            .Attributes(ISAFFieldAttributeEnum.SAFIsPrimaryKey) = True
            .Attributes(ISAFFieldAttributeEnum.SAFIsForeignKey) = True
            .Attributes(ISAFFieldAttributeEnum.SAFDontSave) = True
        End With

        .Add(c)

        c = .newField()
        With c

            ' IDSAFUSER pairs with the SAFUSER link. Like the keys around it, it is flagged
            ' primary key, foreign key and SAFDontSave, with no index.
            .Name = "IDSAFUSER"
            .FType = SAFDataType.SAFLONGDataType
            .Attributes(ISAFFieldAttributeEnum.SAFIsPrimaryKey) = True
            .Attributes(ISAFFieldAttributeEnum.SAFIsForeignKey) = True
            .Attributes(ISAFFieldAttributeEnum.SAFDontSave) = True
        End With

        .Add(c)

        c = .newField()
        With c

            ' IDOWNER, IDPARTNER and IDGRCOMPANY are three separate keys leading to GRCOMPANY
            ' records. Only IDPARTNER and IDGRCOMPANY get an index, so IDOWNER is the unindexed
            ' one of the three.
            .Name = "IDOWNER"
            .FType = SAFDataType.SAFLONGDataType
            .Attributes(ISAFFieldAttributeEnum.SAFIsPrimaryKey) = True
            .Attributes(ISAFFieldAttributeEnum.SAFIsForeignKey) = True
            .Attributes(ISAFFieldAttributeEnum.SAFDontSave) = True
        End With

        .Add(c)

        c = .newField()
        With c

            .Name = "IDPARTNER"
            .FType = SAFDataType.SAFLONGDataType
            .Attributes(ISAFFieldAttributeEnum.SAFIsPrimaryKey) = True
            .Attributes(ISAFFieldAttributeEnum.SAFIsForeignKey) = True
            .Attributes(ISAFFieldAttributeEnum.SAFDontSave) = True
        .IndexType = IndexTypeEnum.SAFIsIndex
        End With

        .Add(c)

        c = .newField()
        With c

            .Name = "IDGRCOMPANY"
            .FType = SAFDataType.SAFLONGDataType
            .Attributes(ISAFFieldAttributeEnum.SAFIsPrimaryKey) = True
            .Attributes(ISAFFieldAttributeEnum.SAFIsForeignKey) = True
            .Attributes(ISAFFieldAttributeEnum.SAFDontSave) = True
        .IndexType = IndexTypeEnum.SAFIsIndex
        End With

        .Add(c)

        c = .newField()
        With c

            ' IDWORKER and IDEREMPLOYEE both lead to EREMPLOYEE records, and neither is indexed.
            .Name = "IDWORKER"
            .FType = SAFDataType.SAFLONGDataType
            .Attributes(ISAFFieldAttributeEnum.SAFIsPrimaryKey) = True
            .Attributes(ISAFFieldAttributeEnum.SAFIsForeignKey) = True
            .Attributes(ISAFFieldAttributeEnum.SAFDontSave) = True
        End With

        .Add(c)

        c = .newField()
        With c

            .Name = "IDEREMPLOYEE"
            .FType = SAFDataType.SAFLONGDataType
            .Attributes(ISAFFieldAttributeEnum.SAFIsPrimaryKey) = True
            .Attributes(ISAFFieldAttributeEnum.SAFIsForeignKey) = True
            .Attributes(ISAFFieldAttributeEnum.SAFDontSave) = True
        End With

        .Add(c)

        c = .newField()
        With c

            ' IDGDCONTRACT pairs with the GDCONTRACT link, and IDSAFFILE with SAFFILE further
            ' down.
            .Name = "IDGDCONTRACT"
            .FType = SAFDataType.SAFLONGDataType
            .Attributes(ISAFFieldAttributeEnum.SAFIsPrimaryKey) = True
            .Attributes(ISAFFieldAttributeEnum.SAFIsForeignKey) = True
            .Attributes(ISAFFieldAttributeEnum.SAFDontSave) = True
        End With

        .Add(c)

        c = .newField()
        With c

            .Name = "IDSAFFILE"
            .FType = SAFDataType.SAFLONGDataType
            .Attributes(ISAFFieldAttributeEnum.SAFIsPrimaryKey) = True
            .Attributes(ISAFFieldAttributeEnum.SAFIsForeignKey) = True
            .Attributes(ISAFFieldAttributeEnum.SAFDontSave) = True
        End With

        .Add(c)

        c = .newField()
        With c

            ' IDBRACCOUNT is indexed, as are IDEXPENSEACCOUNT and IDINTERIMACCOUNT, the other two
            ' keys that lead to BRACCOUNT records.
            .Name = "IDBRACCOUNT"
            .FType = SAFDataType.SAFLONGDataType
            .Attributes(ISAFFieldAttributeEnum.SAFIsPrimaryKey) = True
            .Attributes(ISAFFieldAttributeEnum.SAFIsForeignKey) = True
            .Attributes(ISAFFieldAttributeEnum.SAFDontSave) = True
        .IndexType = IndexTypeEnum.SAFIsIndex
        End With

        .Add(c)

        c = .newField()
        With c

            ' REFTYPE is the only key stored as a STRING, sized 30, rather than as a LONG. Its
            ' index type is set before SAFDontSave, unlike the fields around it.
            .Name = "REFTYPE"
            ' No link in this method names REFTYPE as its LinkProperty.Value, so it is the only
            ' shared key without a matching link. A value longer than 30 characters exceeds its
            ' Size; for example, 35 characters would be 5 over.
            .FType = SAFDataType.SAFSTRINGDataType
            .Size = 30
            .Attributes(ISAFFieldAttributeEnum.SAFIsPrimaryKey) = True
            .Attributes(ISAFFieldAttributeEnum.SAFIsForeignKey) = True
        .IndexType = IndexTypeEnum.SAFIsIndex
            .Attributes(ISAFFieldAttributeEnum.SAFDontSave) = True
        End With

        .Add(c)

        c = .newField()
        With c

            ' Inward link: it selects VDVOUCHERROW records whose IDSOURCEDOC equals this
            ' document's ID. The BDBOOKINGO and SOURCEDOCSAFBT links below pair on the same
            ' IDSOURCEDOC column.
            .Name = "SOURCEDOCVDVROW"
            ' SOURCEDOCVDVROW starts the forty-three shared links. Each of them sets SAFDontSave
            ' right after FType and before LinkObject.
            .FType = SAFDataType.SAFOBJECTDataType
            .Attributes(ISAFFieldAttributeEnum.SAFDontSave) = True
            .LinkObject = "VDVOUCHERROW"
            ' SAFLinkCPI alone is also the setting of BDBOOKINGORDER, SOURCEDOCSAFBT,
            ' SAFBTRANSACTION, DOCDDSDROW, SAFNOTEROW, DOC1DRAFT and DOC2DRAFT.
            .LinkAttributes = LinkAttributeEnum.SAFLinkCPI
            .LinkQuery = "IDSOURCEDOC=<?>"

            With .LinkProperty
                .Name = "IDSOURCEDOC"
                .Value = "ID"
            End With

        End With

        .Add(c)

        c = .newField()
        With c

            ' PARTNERBACC and OWNERBACC both point at GRBANKACCOUNT, told apart by IDPARTNERBACC
            ' and IDOWNERBACC.
            .Name = "PARTNERBACC"
            .FType = SAFDataType.SAFOBJECTDataType
            .Attributes(ISAFFieldAttributeEnum.SAFDontSave) = True
            .LinkObject = "GRBANKACCOUNT"
            ' PARTNERBACC begins the outward lookups of the shared block. Each is an ID=<?> query
            ' with SAFLinkExtQueryIsProperty and a Value naming one of the shared keys.
            .LinkAttributes = LinkAttributeEnum.SAFLinkExtQueryIsProperty
            .LinkQuery = "ID=<?>"

            With .LinkProperty
                .Name = "ID"
                .Value = "IDPARTNERBACC"
            End With

        End With

        .Add(c)

        c = .newField()
        With c

            .Name = "OWNERBACC"
            .FType = SAFDataType.SAFOBJECTDataType
            .Attributes(ISAFFieldAttributeEnum.SAFDontSave) = True
            .LinkObject = "GRBANKACCOUNT"
            .LinkAttributes = LinkAttributeEnum.SAFLinkExtQueryIsProperty
            .LinkQuery = "ID=<?>"

            With .LinkProperty
                .Name = "ID"
                .Value = "IDOWNERBACC"
            End With

        End With

        .Add(c)

        c = .newField()
        With c

            .Name = "GRDOCSERIES"
            .FType = SAFDataType.SAFOBJECTDataType
            .Attributes(ISAFFieldAttributeEnum.SAFDontSave) = True
            .LinkObject = "GRDOCSERIES"
            .LinkAttributes = LinkAttributeEnum.SAFLinkExtQueryIsProperty
            .LinkQuery = "ID=<?>"

            With .LinkProperty
                .Name = "ID"
                .Value = "IDGRDOCSERIES"
            End With

        End With

        .Add(c)

        c = .newField()
        With c

            .Name = "GRDOCTYPE"
            .FType = SAFDataType.SAFOBJECTDataType
            .Attributes(ISAFFieldAttributeEnum.SAFDontSave) = True
            .LinkObject = "GRDOCTYPE"
            .LinkAttributes = LinkAttributeEnum.SAFLinkExtQueryIsProperty
            .LinkQuery = "ID=<?>"

            With .LinkProperty
                .Name = "ID"
                .Value = "IDGRDOCTYPE"
            End With

        End With

        .Add(c)

        c = .newField()
        With c

            ' GRCOMMENT, GDTAX, SAFBTRANSACTION, DDSTOREDROW and SAFNOTEROW all pair their
            ' IDGDOCUMENT column with this document's ID.
            .Name = "GRCOMMENT"
            .FType = SAFDataType.SAFOBJECTDataType
            .Attributes(ISAFFieldAttributeEnum.SAFDontSave) = True
            .LinkObject = "GRCOMMENT"
            ' GRCOMMENT, like PREVDOCREL, NEXTDOCREL, GDTAX and TJOURNALENTRY, combines
            ' SAFLinkPrivate with SAFLinkCPI and no other flag.
            .LinkAttributes = LinkAttributeEnum.SAFLinkPrivate Or LinkAttributeEnum.SAFLinkCPI
            .LinkQuery = "IDGDOCUMENT=<?>"

            With .LinkProperty
                .Name = "IDGDOCUMENT"
                .Value = "ID"
            End With

        End With

        .Add(c)

        c = .newField()
        With c

            ' PREVDOCREL and NEXTDOCREL read the same GDOCREL object from opposite columns:
            ' IDPREVDOC here, IDNEXTDOC next. Swapping the column names swaps the direction.
            .Name = "PREVDOCREL"
            .FType = SAFDataType.SAFOBJECTDataType
            .Attributes(ISAFFieldAttributeEnum.SAFDontSave) = True
            .LinkObject = "GDOCREL"
            .LinkAttributes = LinkAttributeEnum.SAFLinkPrivate Or LinkAttributeEnum.SAFLinkCPI
            .LinkQuery = "IDPREVDOC=<?>"

            With .LinkProperty
                .Name = "IDPREVDOC"
                .Value = "ID"
            End With

        End With

        .Add(c)

        c = .newField()
        With c

            .Name = "NEXTDOCREL"
            .FType = SAFDataType.SAFOBJECTDataType
            .Attributes(ISAFFieldAttributeEnum.SAFDontSave) = True
            .LinkObject = "GDOCREL"
            .LinkAttributes = LinkAttributeEnum.SAFLinkPrivate Or LinkAttributeEnum.SAFLinkCPI
            ' NEXTDOCREL is PREVDOCREL with IDPREVDOC replaced by IDNEXTDOC in both LinkQuery and
            ' LinkProperty.Name. Missing either replacement would leave the query and the property
            ' naming different columns.
            .LinkQuery = "IDNEXTDOC=<?>"

            With .LinkProperty
                .Name = "IDNEXTDOC"
                .Value = "ID"
            End With

        End With

        .Add(c)

        c = .newField()
        With c

            .Name = "GDTAX"
            .FType = SAFDataType.SAFOBJECTDataType
            .Attributes(ISAFFieldAttributeEnum.SAFDontSave) = True
            ' GDTAX is an inward link selected by IDGDOCUMENT. The GRTAX link further down is an
            ' outward lookup through IDGRTAX, a separate relation.
            .LinkObject = "GDTAX"
            .LinkAttributes = LinkAttributeEnum.SAFLinkPrivate Or LinkAttributeEnum.SAFLinkCPI
            .LinkQuery = "IDGDOCUMENT=<?>"

            With .LinkProperty
                .Name = "IDGDOCUMENT"
                .Value = "ID"
            End With

        End With

        .Add(c)

        c = .newField()
        With c

            ' JOURNALENTRY reads BBOOKING and TJOURNALENTRY reads BTBOOKING, both through IDDOC.
            ' Only JOURNALENTRY has SAFLinkExtEdit; TJOURNALENTRY has SAFLinkCPI instead.
            .Name = "JOURNALENTRY"
            .FType = SAFDataType.SAFOBJECTDataType
            .Attributes(ISAFFieldAttributeEnum.SAFDontSave) = True
            .LinkObject = "BBOOKING"
            ' JOURNALENTRY is the only link with Value ID that lacks SAFLinkCPI. It and GDOCUMENT
            ' are the only two links in the method carrying SAFLinkExtEdit.
            .LinkAttributes = LinkAttributeEnum.SAFLinkPrivate Or LinkAttributeEnum.SAFLinkExtEdit
            .LinkQuery = "IDDOC=<?>"

            With .LinkProperty
                .Name = "IDDOC"
                .Value = "ID"
            End With

        End With

        .Add(c)

        c = .newField()
        With c

            ' GA and GB register links each use the key with the same number. A mismatched number
            ' would silently join the wrong register.
            .Name = "GAREGISTER1"
            .FType = SAFDataType.SAFOBJECTDataType
            .Attributes(ISAFFieldAttributeEnum.SAFDontSave) = True
            ' All ten register links are identical apart from the letter and digit, which appear
            ' in three places in each block: the field Name, LinkObject and the Value key.
            .LinkObject = "GAREGISTER1"
            .LinkAttributes = LinkAttributeEnum.SAFLinkExtQueryIsProperty
            .LinkQuery = "ID=<?>"

            With .LinkProperty
                .Name = "ID"
                .Value = "IDGAREGISTER1"
            End With

        End With

        .Add(c)

        c = .newField()
        With c

            .Name = "GAREGISTER2"
            .FType = SAFDataType.SAFOBJECTDataType
            .Attributes(ISAFFieldAttributeEnum.SAFDontSave) = True
            .LinkObject = "GAREGISTER2"
            .LinkAttributes = LinkAttributeEnum.SAFLinkExtQueryIsProperty
            .LinkQuery = "ID=<?>"

            With .LinkProperty
                .Name = "ID"
                .Value = "IDGAREGISTER2"
            End With

        End With

        .Add(c)

        c = .newField()
        With c

            .Name = "GAREGISTER3"
            .FType = SAFDataType.SAFOBJECTDataType
            .Attributes(ISAFFieldAttributeEnum.SAFDontSave) = True
            .LinkObject = "GAREGISTER3"
            .LinkAttributes = LinkAttributeEnum.SAFLinkExtQueryIsProperty
            .LinkQuery = "ID=<?>"

            With .LinkProperty
                .Name = "ID"
                .Value = "IDGAREGISTER3"
            End With

        End With

        .Add(c)

        c = .newField()
        With c

            .Name = "GAREGISTER4"
            .FType = SAFDataType.SAFOBJECTDataType
            .Attributes(ISAFFieldAttributeEnum.SAFDontSave) = True
            .LinkObject = "GAREGISTER4"
            .LinkAttributes = LinkAttributeEnum.SAFLinkExtQueryIsProperty
            .LinkQuery = "ID=<?>"

            With .LinkProperty
                .Name = "ID"
                .Value = "IDGAREGISTER4"
            End With

        End With

        .Add(c)

        c = .newField()
        With c

            .Name = "GAREGISTER5"
            .FType = SAFDataType.SAFOBJECTDataType
            .Attributes(ISAFFieldAttributeEnum.SAFDontSave) = True
            .LinkObject = "GAREGISTER5"
            .LinkAttributes = LinkAttributeEnum.SAFLinkExtQueryIsProperty
            .LinkQuery = "ID=<?>"

            With .LinkProperty
                .Name = "ID"
                .Value = "IDGAREGISTER5"
            End With

        End With

        .Add(c)

        c = .newField()
        With c

            .Name = "GBREGISTER1"
            .FType = SAFDataType.SAFOBJECTDataType
            .Attributes(ISAFFieldAttributeEnum.SAFDontSave) = True
            ' The GB links repeat the GA pattern. For example, GBREGISTER3 must name
            ' IDGBREGISTER3; with IDGAREGISTER3 it would take its ID from the GA key.
            .LinkObject = "GBREGISTER1"
            .LinkAttributes = LinkAttributeEnum.SAFLinkExtQueryIsProperty
            .LinkQuery = "ID=<?>"

            With .LinkProperty
                .Name = "ID"
                .Value = "IDGBREGISTER1"
            End With

        End With

        .Add(c)

        c = .newField()
        With c

            .Name = "GBREGISTER2"
            .FType = SAFDataType.SAFOBJECTDataType
            .Attributes(ISAFFieldAttributeEnum.SAFDontSave) = True
            .LinkObject = "GBREGISTER2"
            .LinkAttributes = LinkAttributeEnum.SAFLinkExtQueryIsProperty
            .LinkQuery = "ID=<?>"

            With .LinkProperty
                .Name = "ID"
                .Value = "IDGBREGISTER2"
            End With

        End With

        .Add(c)

        c = .newField()
        With c

            .Name = "GBREGISTER3"
            .FType = SAFDataType.SAFOBJECTDataType
            .Attributes(ISAFFieldAttributeEnum.SAFDontSave) = True
            .LinkObject = "GBREGISTER3"
            .LinkAttributes = LinkAttributeEnum.SAFLinkExtQueryIsProperty
            .LinkQuery = "ID=<?>"

            With .LinkProperty
                .Name = "ID"
                .Value = "IDGBREGISTER3"
            End With

        End With

        .Add(c)

        c = .newField()
        With c

            .Name = "GBREGISTER4"
            .FType = SAFDataType.SAFOBJECTDataType
            .Attributes(ISAFFieldAttributeEnum.SAFDontSave) = True
            .LinkObject = "GBREGISTER4"
            .LinkAttributes = LinkAttributeEnum.SAFLinkExtQueryIsProperty
            .LinkQuery = "ID=<?>"

            With .LinkProperty
                .Name = "ID"
                .Value = "IDGBREGISTER4"
            End With

        End With

        .Add(c)

        c = .newField()
        With c

            .Name = "GBREGISTER5"
            .FType = SAFDataType.SAFOBJECTDataType
            .Attributes(ISAFFieldAttributeEnum.SAFDontSave) = True
            .LinkObject = "GBREGISTER5"
            .LinkAttributes = LinkAttributeEnum.SAFLinkExtQueryIsProperty
            .LinkQuery = "ID=<?>"

            With .LinkProperty
                .Name = "ID"
                .Value = "IDGBREGISTER5"
            End With

        End With

        .Add(c)

        c = .newField()
        With c

            .Name = "DRSTORE"
            .FType = SAFDataType.SAFOBJECTDataType
            .Attributes(ISAFFieldAttributeEnum.SAFDontSave) = True
            ' DRSTORE, GRDEPARTMENT, GRPROJECT, GRTAX, GRCURRENCY and SAFUSER each read the object
            ' of the same name through the matching ID-prefixed key.
            .LinkObject = "DRSTORE"
            .LinkAttributes = LinkAttributeEnum.SAFLinkExtQueryIsProperty
            .LinkQuery = "ID=<?>"

            With .LinkProperty
                .Name = "ID"
                .Value = "IDDRSTORE"
            End With

        End With

        .Add(c)

        c = .newField()
        With c

            .Name = "GRDEPARTMENT"
            .FType = SAFDataType.SAFOBJECTDataType
            .Attributes(ISAFFieldAttributeEnum.SAFDontSave) = True
            .LinkObject = "GRDEPARTMENT"
            .LinkAttributes = LinkAttributeEnum.SAFLinkExtQueryIsProperty
            .LinkQuery = "ID=<?>"

            With .LinkProperty
                .Name = "ID"
                .Value = "IDGRDEPARTMENT"
            End With

        End With

        .Add(c)

        c = .newField()
        With c

            .Name = "GRPROJECT"
            .FType = SAFDataType.SAFOBJECTDataType
            .Attributes(ISAFFieldAttributeEnum.SAFDontSave) = True
            .LinkObject = "GRPROJECT"
            .LinkAttributes = LinkAttributeEnum.SAFLinkExtQueryIsProperty
            .LinkQuery = "ID=<?>"

            With .LinkProperty
                .Name = "ID"
                .Value = "IDGRPROJECT"
            End With

        End With

        .Add(c)

        c = .newField()
        With c

            .Name = "GRTAX"
            .FType = SAFDataType.SAFOBJECTDataType
            .Attributes(ISAFFieldAttributeEnum.SAFDontSave) = True
            .LinkObject = "GRTAX"
            .LinkAttributes = LinkAttributeEnum.SAFLinkExtQueryIsProperty
            .LinkQuery = "ID=<?>"

            With .LinkProperty
                .Name = "ID"
                .Value = "IDGRTAX"
            End With

        End With

        .Add(c)

        c = .newField()
        With c

            .Name = "GRCURRENCY"
            .FType = SAFDataType.SAFOBJECTDataType
            .Attributes(ISAFFieldAttributeEnum.SAFDontSave) = True
            .LinkObject = "GRCURRENCY"
            .LinkAttributes = LinkAttributeEnum.SAFLinkExtQueryIsProperty
            .LinkQuery = "ID=<?>"

            With .LinkProperty
                .Name = "ID"
                .Value = "IDGRCURRENCY"
            End With

        End With

        .Add(c)

        c = .newField()
        With c

            .Name = "SAFUSER"
            .FType = SAFDataType.SAFOBJECTDataType
            .Attributes(ISAFFieldAttributeEnum.SAFDontSave) = True
            .LinkObject = "SAFUSER"
            .LinkAttributes = LinkAttributeEnum.SAFLinkExtQueryIsProperty
            .LinkQuery = "ID=<?>"

            With .LinkProperty
                .Name = "ID"
                .Value = "IDSAFUSER"
            End With

        End With

        .Add(c)

        c = .newField()
        With c

            ' OWNER, PARTNER and GRCOMPANY all point at GRCOMPANY through three separate keys:
            ' IDOWNER, IDPARTNER and IDGRCOMPANY.
            .Name = "OWNER"
            .FType = SAFDataType.SAFOBJECTDataType
            .Attributes(ISAFFieldAttributeEnum.SAFDontSave) = True
            ' OWNER reads GRCOMPANY through IDOWNER, which has no index, while PARTNER and
            ' GRCOMPANY use indexed keys.
            .LinkObject = "GRCOMPANY"
            .LinkAttributes = LinkAttributeEnum.SAFLinkExtQueryIsProperty
            .LinkQuery = "ID=<?>"

            With .LinkProperty
                .Name = "ID"
                .Value = "IDOWNER"
            End With

        End With

        .Add(c)

        c = .newField()
        With c

            .Name = "PARTNER"
            .FType = SAFDataType.SAFOBJECTDataType
            .Attributes(ISAFFieldAttributeEnum.SAFDontSave) = True
            .LinkObject = "GRCOMPANY"
            .LinkAttributes = LinkAttributeEnum.SAFLinkExtQueryIsProperty
            .LinkQuery = "ID=<?>"

            With .LinkProperty
                .Name = "ID"
                .Value = "IDPARTNER"
            End With

        End With

        .Add(c)

        c = .newField()
        With c

            .Name = "GRCOMPANY"
            .FType = SAFDataType.SAFOBJECTDataType
            .Attributes(ISAFFieldAttributeEnum.SAFDontSave) = True
            .LinkObject = "GRCOMPANY"
            .LinkAttributes = LinkAttributeEnum.SAFLinkExtQueryIsProperty
            .LinkQuery = "ID=<?>"

            With .LinkProperty
                .Name = "ID"
                .Value = "IDGRCOMPANY"
            End With

        End With

        .Add(c)

        c = .newField()
        With c

            ' WORKER and EREMPLOYEE both point at EREMPLOYEE, through IDWORKER and IDEREMPLOYEE.
            ' The two can name different records.
            .Name = "WORKER"
            .FType = SAFDataType.SAFOBJECTDataType
            .Attributes(ISAFFieldAttributeEnum.SAFDontSave) = True
            .LinkObject = "EREMPLOYEE"
            .LinkAttributes = LinkAttributeEnum.SAFLinkExtQueryIsProperty
            .LinkQuery = "ID=<?>"

            With .LinkProperty
                .Name = "ID"
                .Value = "IDWORKER"
            End With

        End With

        .Add(c)

        c = .newField()
        With c

            .Name = "EREMPLOYEE"
            .FType = SAFDataType.SAFOBJECTDataType
            .Attributes(ISAFFieldAttributeEnum.SAFDontSave) = True
            .LinkObject = "EREMPLOYEE"
            .LinkAttributes = LinkAttributeEnum.SAFLinkExtQueryIsProperty
            .LinkQuery = "ID=<?>"

            With .LinkProperty
                .Name = "ID"
                .Value = "IDEREMPLOYEE"
            End With

        End With

        .Add(c)

        c = .newField()
        With c

            .Name = "BDBOOKINGORDER"
            .FType = SAFDataType.SAFOBJECTDataType
            .Attributes(ISAFFieldAttributeEnum.SAFDontSave) = True
            ' The field is named BDBOOKINGORDER while its LinkObject is BDBOOKINGO. The two
            ' strings are set separately and do not match, unlike most links here.
            .LinkObject = "BDBOOKINGO"
            .LinkAttributes = LinkAttributeEnum.SAFLinkCPI
            .LinkQuery = "IDSOURCEDOC=<?>"

            With .LinkProperty
                .Name = "IDSOURCEDOC"
                .Value = "ID"
            End With

        End With

        .Add(c)

        c = .newField()
        With c

            .Name = "TJOURNALENTRY"
            .FType = SAFDataType.SAFOBJECTDataType
            .Attributes(ISAFFieldAttributeEnum.SAFDontSave) = True
            .LinkObject = "BTBOOKING"
            ' IDDOC is the query column of three links: JOURNALENTRY, TJOURNALENTRY and
            ' DOCDDSDROW. Each reads a different object.
            .LinkAttributes = LinkAttributeEnum.SAFLinkPrivate Or LinkAttributeEnum.SAFLinkCPI
            .LinkQuery = "IDDOC=<?>"

            With .LinkProperty
                .Name = "IDDOC"
                .Value = "ID"
            End With

        End With

        .Add(c)

        c = .newField()
        With c

            ' SOURCEDOCSAFBT and SAFBTRANSACTION read the same object through different columns:
            ' IDSOURCEDOC here, IDGDOCUMENT next.
            .Name = "SOURCEDOCSAFBT"
            .FType = SAFDataType.SAFOBJECTDataType
            .Attributes(ISAFFieldAttributeEnum.SAFDontSave) = True
            .LinkObject = "SAFBTRANSACTION"
            .LinkAttributes = LinkAttributeEnum.SAFLinkCPI
            .LinkQuery = "IDSOURCEDOC=<?>"

            With .LinkProperty
                .Name = "IDSOURCEDOC"
                .Value = "ID"
            End With

        End With

        .Add(c)

        c = .newField()
        With c

            .Name = "SAFBTRANSACTION"
            .FType = SAFDataType.SAFOBJECTDataType
            .Attributes(ISAFFieldAttributeEnum.SAFDontSave) = True
            .LinkObject = "SAFBTRANSACTION"
            .LinkAttributes = LinkAttributeEnum.SAFLinkCPI
            ' Because SAFBTRANSACTION is reached through two columns, a record whose IDSOURCEDOC
            ' and IDGDOCUMENT both hold this ID appears in both SOURCEDOCSAFBT and
            ' SAFBTRANSACTION.
            .LinkQuery = "IDGDOCUMENT=<?>"

            With .LinkProperty
                .Name = "IDGDOCUMENT"
                .Value = "ID"
            End With

        End With

        .Add(c)

        c = .newField()
        With c

            .Name = "GDCONTRACT"
            .FType = SAFDataType.SAFOBJECTDataType
            .Attributes(ISAFFieldAttributeEnum.SAFDontSave) = True
            ' GDCONTRACT is an outward lookup through IDGDCONTRACT with the usual ID=<?> shape. No
            ' inward link in this method targets GDCONTRACT.
            .LinkObject = "GDCONTRACT"
            .LinkAttributes = LinkAttributeEnum.SAFLinkExtQueryIsProperty
            .LinkQuery = "ID=<?>"

            With .LinkProperty
                .Name = "ID"
                .Value = "IDGDCONTRACT"
            End With

        End With

        .Add(c)

        c = .newField()
        With c

            ' DDSTOREDROW and DOCDDSDROW read the same object, through IDGDOCUMENT and IDDOC
            ' respectively. Only the first has SAFLinkPrivate and SAFLinkShowSelectEditor.
            .Name = "DDSTOREDROW"
            .FType = SAFDataType.SAFOBJECTDataType
            .Attributes(ISAFFieldAttributeEnum.SAFDontSave) = True
            .LinkObject = "DDSTOREDROW"
            .LinkAttributes = LinkAttributeEnum.SAFLinkPrivate Or LinkAttributeEnum.SAFLinkShowSelectEditor Or LinkAttributeEnum.SAFLinkCPI
            .LinkQuery = "IDGDOCUMENT=<?>"

            With .LinkProperty
                .Name = "IDGDOCUMENT"
                .Value = "ID"
            End With

        End With

        .Add(c)

        c = .newField()
        With c

            .Name = "DOCDDSDROW"
            .FType = SAFDataType.SAFOBJECTDataType
            .Attributes(ISAFFieldAttributeEnum.SAFDontSave) = True
            .LinkObject = "DDSTOREDROW"
            .LinkAttributes = LinkAttributeEnum.SAFLinkCPI
            .LinkQuery = "IDDOC=<?>"

            With .LinkProperty
                .Name = "IDDOC"
                .Value = "ID"
            End With

        End With

        .Add(c)

        c = .newField()
        With c

            ' SAFFILE is an outward lookup paired with IDSAFFILE.
            .Name = "SAFFILE"
            .FType = SAFDataType.SAFOBJECTDataType
            .Attributes(ISAFFieldAttributeEnum.SAFDontSave) = True
            .LinkObject = "SAFFILE"
            .LinkAttributes = LinkAttributeEnum.SAFLinkExtQueryIsProperty
            .LinkQuery = "ID=<?>"

            With .LinkProperty
                .Name = "ID"
                .Value = "IDSAFFILE"
            End With

        End With

        .Add(c)

        c = .newField()
        With c

            .Name = "SAFNOTEROW"
            .FType = SAFDataType.SAFOBJECTDataType
            .Attributes(ISAFFieldAttributeEnum.SAFDontSave) = True
            .LinkObject = "SAFNOTEROW"
            .LinkAttributes = LinkAttributeEnum.SAFLinkCPI
            .LinkQuery = "IDGDOCUMENT=<?>"

            With .LinkProperty
                .Name = "IDGDOCUMENT"
                .Value = "ID"
            End With

        End With

        .Add(c)

        c = .newField()
        With c

            ' DOC1DRAFT and DOC2DRAFT select GDDRAFT records by IDCREATEDDOC1 and IDCREATEDDOC2.
            ' One draft record can appear in both if both columns hold this ID.
            .Name = "DOC1DRAFT"
            .FType = SAFDataType.SAFOBJECTDataType
            .Attributes(ISAFFieldAttributeEnum.SAFDontSave) = True
            ' GDDRAFT is the LinkObject of both draft links. Only the digit in IDCREATEDDOC1 and
            ' IDCREATEDDOC2 separates them, and it must match in LinkQuery and in
            ' LinkProperty.Name.
            .LinkObject = "GDDRAFT"
            .LinkAttributes = LinkAttributeEnum.SAFLinkCPI
            .LinkQuery = "IDCREATEDDOC1=<?>"

            With .LinkProperty
                .Name = "IDCREATEDDOC1"
                .Value = "ID"
            End With

        End With

        .Add(c)

        c = .newField()
        With c

            .Name = "DOC2DRAFT"
            .FType = SAFDataType.SAFOBJECTDataType
            .Attributes(ISAFFieldAttributeEnum.SAFDontSave) = True
            .LinkObject = "GDDRAFT"
            .LinkAttributes = LinkAttributeEnum.SAFLinkCPI
            .LinkQuery = "IDCREATEDDOC2=<?>"

            With .LinkProperty
                .Name = "IDCREATEDDOC2"
                .Value = "ID"
            End With

        End With

        .Add(c)

        c = .newField()
        With c

            ' BRACCOUNT is the third link to BRACCOUNT, paired with IDBRACCOUNT, after
            ' EXPENSEACCOUNT and INTERIMACCOUNT.
            .Name = "BRACCOUNT"
            .FType = SAFDataType.SAFOBJECTDataType
            .Attributes(ISAFFieldAttributeEnum.SAFDontSave) = True
            ' BRACCOUNT is the last field added and the 131st in the list: 1 ID, 11 pay-run, 34
            ' general, 6 kind keys, 7 kind links, 29 shared keys and 43 shared links.
            .LinkObject = "BRACCOUNT"
            .LinkAttributes = LinkAttributeEnum.SAFLinkExtQueryIsProperty
            .LinkQuery = "ID=<?>"

            With .LinkProperty
                .Name = "ID"
                .Value = "IDBRACCOUNT"
            End With

        End With

        ' This final Add ends the work on mData.Fields. The two query strings after the outer End
        ' With are set on mData itself, outside that block.
        .Add(c)

    End With

        ' The read query takes rows from WDocument whose DocName is 'WDAccount', the same text as
        ' this class name. The DOCNAME field above is sized 20, so this 9-character kind name
        ' fits. Renaming the kind means changing this literal and the stored DocName values
        ' together, or existing documents stop matching.
        mData.Attributes(ISAFObjectAttributeEnum.SAFROQuery) = "SELECT * FROM WDocument WHERE DocName='WDAccount'"
        ' The list query reads WDACCOUNT with no DocName filter, unlike the read query above. The
        ' two queries are set only after every field has been added.
        mData.Query = "SELECT * FROM WDACCOUNT"

End Sub

#End Region

End Class
