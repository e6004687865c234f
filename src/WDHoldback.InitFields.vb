Option Compare Text


Imports Mellaria.SAF.SAFTypeLibNET

Partial Public Class WDHoldback
    Implements ISAFObject

   
    ''' <summary>
    ''' Builds the field list and object attributes for WDHoldback. Scalar columns come first, then
    ''' groups of ID columns, each followed by the links that read them. The doc class filter and
    ''' table query are set last.
    ''' </summary>
    Private Sub InitFields()
        ' Every call inside this block, including Clear, newField and Add, goes to mData.Fields,
        ' so mData must already be set when InitFields runs. If it is Nothing, this line throws
        ' before any field is built, and the doc class filter and query at the end are not set
        ' either, because they come after this block.
        With mData.Fields
            ' Empties the list first, so a repeat call starts from nothing.
            .Clear()
            ' One ISAFField variable serves every field in the list. Only members reached through
            ' that interface are set below: Name, FType, Size, DefaultValue, IndexType and
            ' Attributes on every kind of field, plus LinkObject, LinkQuery, LinkAttributes and
            ' LinkProperty on the link fields.
            Dim fld As ISAFField
            ' Every field gets a fresh object from newField before its With block. Without this
            ' call, the next block would change the object already passed to Add.
            fld = .newField
            ' The order of property settings within a block varies between fields. For example,
            ' ISCERTIFIED sets saVirtual before FType, and REFTYPE sets IndexType before
            ' saMandatory. Name always comes first, so the start of each statement line tells
            ' which field the block configures.
            With fld
                ' ID is flagged prime key and mandatory but not required. Every link below whose
                ' LinkProperty.Value is "ID" reads this column.
                .Name = "ID" : .FType = SAFDataType.SAFINT : .Attributes(ISAFFieldAttributeEnum.saPrimeryKey) = True : .Attributes(ISAFFieldAttributeEnum.saMandatory) = True
            End With
            ' Add is what puts the configured field into the list, and each With block is paired
            ' with exactly one Add.
            .Add(fld)
            fld = .newField
            With fld
                ' BEGINDATE through WRPERSONIDS carry saRequired only. From SYS_FLAGS onward, most
                ' fields also carry saMandatory. When adding a field, place it in the group whose
                ' flags it should share.
                .Name = "BEGINDATE" : .FType = SAFDataType.SAFDATE : .Attributes(ISAFFieldAttributeEnum.saRequired) = True
            End With
            .Add(fld)
            fld = .newField
            With fld
                ' ENDDATE has exactly the same type and flags as BEGINDATE. Nothing in this method
                ' relates the two values, so no rule that ENDDATE falls on or after BEGINDATE is
                ' expressed by this layout. Such a check would have to live wherever the values
                ' are written.
                .Name = "ENDDATE" : .FType = SAFDataType.SAFDATE : .Attributes(ISAFFieldAttributeEnum.saRequired) = True
            End With
            .Add(fld)
            fld = .newField
            With fld
                ' EREMPLOYEECATIDS and the WR...IDS fields below are blobs and set no Size. Only
                ' the string fields here take one.
                .Name = "EREMPLOYEECATIDS" : .FType = SAFDataType.SAFBLOB : .Attributes(ISAFFieldAttributeEnum.saRequired) = True
            End With
            .Add(fld)
            fld = .newField
            With fld
                ' At 512, this is the largest string size in this layout. FILESOURCE values longer
                ' than that do not fit the declared column.
                .Name = "FILESOURCE" : .FType = SAFDataType.SAFSTRING : .Size = 512 : .Attributes(ISAFFieldAttributeEnum.saRequired) = True
            End With
            .Add(fld)
            fld = .newField
            With fld
                ' Only BOOKSTATE sets a DefaultValue in this layout. PARTIALPAYOUT, like the other
                ' booleans GROSS_NET, ISAPPROXIMATED, ISCERTIFIED and ISCHANGED, gets no default
                ' here, so this method does not decide its starting value.
                .Name = "PARTIALPAYOUT" : .FType = SAFDataType.SAFBOOL : .Attributes(ISAFFieldAttributeEnum.saRequired) = True
            End With
            .Add(fld)
            fld = .newField
            With fld
                ' PAYOUTDATE shares only a name prefix with PARTIALPAYOUT and with the
                ' PAYOUTDOCTYPE and PAYOUTDOCSERIES links further down. No link or query in this
                ' method reads it, so changing its type or flags touches no other field declared
                ' here.
                .Name = "PAYOUTDATE" : .FType = SAFDataType.SAFDATE : .Attributes(ISAFFieldAttributeEnum.saRequired) = True
            End With
            .Add(fld)
            fld = .newField
            With fld
                ' The blob columns whose names end in IDS, from EREMPLOYEECATIDS to WRPERSONIDS,
                ' are plain data fields, not links. None of them sets LinkObject or LinkQuery, and
                ' no LinkProperty.Value below names any of them, so whatever they hold is not
                ' resolved into objects by this field list.
                .Name = "WRPAYACCOUNTCATIDS" : .FType = SAFDataType.SAFBLOB : .Attributes(ISAFFieldAttributeEnum.saRequired) = True
            End With
            .Add(fld)
            fld = .newField
            With fld
                .Name = "WRPAYACCOUNTIDS" : .FType = SAFDataType.SAFBLOB : .Attributes(ISAFFieldAttributeEnum.saRequired) = True
            End With
            .Add(fld)
            fld = .newField
            With fld
                .Name = "WRPAYHOLDBACKCATIDS" : .FType = SAFDataType.SAFBLOB : .Attributes(ISAFFieldAttributeEnum.saRequired) = True
            End With
            .Add(fld)
            fld = .newField
            With fld
                .Name = "WRPAYHOLDBACKIDS" : .FType = SAFDataType.SAFBLOB : .Attributes(ISAFFieldAttributeEnum.saRequired) = True
            End With
            .Add(fld)
            fld = .newField
            With fld
                ' WRPERSONIDS is separate from the WRPERSON link further down. That link reads the
                ' single integer column IDWRPERSON, not this blob, so filling WRPERSONIDS does not
                ' change which WRPERSON row the link resolves.
                .Name = "WRPERSONIDS" : .FType = SAFDataType.SAFBLOB : .Attributes(ISAFFieldAttributeEnum.saRequired) = True
            End With
            .Add(fld)
            fld = .newField
            With fld
                ' SYS_FLAGS, REXCHANGERATE, REXCHANGERATEREF and TS carry the same prime key flag
                ' as ID. A filter on that flag returns all of them together with ID.
                .Name = "SYS_FLAGS" : .FType = SAFDataType.SAFLONG : .Attributes(ISAFFieldAttributeEnum.saPrimeryKey) = True : .Attributes(ISAFFieldAttributeEnum.saMandatory) = True
            End With
            .Add(fld)
            fld = .newField
            With fld
                ' The names from APPROXDIFFERENCE to TS run in alphabetical order, as do the names
                ' from BEGINDATE to WRPERSONIDS before SYS_FLAGS. Only ID stands outside that
                ' order, at the head of the list. A new scalar field placed by name keeps each run
                ' sorted, which makes the list easy to scan against the table definition.
                .Name = "APPROXDIFFERENCE" : .FType = SAFDataType.SAFFLOAT : .Attributes(ISAFFieldAttributeEnum.saRequired) = True : .Attributes(ISAFFieldAttributeEnum.saMandatory) = True
            End With
            .Add(fld)
            fld = .newField
            With fld
                ' APPROXDIFFERENCEBASE differs from APPROXDIFFERENCE only in its name. The flags
                ' are written out separately for each column, so changing the flags on one member
                ' of a triple leaves the other two as they were. All three have to be edited to
                ' keep the triple uniform.
                .Name = "APPROXDIFFERENCEBASE" : .FType = SAFDataType.SAFFLOAT : .Attributes(ISAFFieldAttributeEnum.saRequired) = True : .Attributes(ISAFFieldAttributeEnum.saMandatory) = True
            End With
            .Add(fld)
            fld = .newField
            With fld
                ' APPROXDIFFERENCEREF closes the first amount triple. There is no shared
                ' definition behind a triple: each variant is its own block. Adding a fourth
                ' variant would therefore mean one more block for each of the APPROXDIFFERENCE,
                ' TAXAMOUNT and TOTALAMOUNT triples.
                .Name = "APPROXDIFFERENCEREF" : .FType = SAFDataType.SAFFLOAT : .Attributes(ISAFFieldAttributeEnum.saRequired) = True : .Attributes(ISAFFieldAttributeEnum.saMandatory) = True
            End With
            .Add(fld)
            fld = .newField
            With fld
                ' BOOKSTATE is 2 characters wide, and its default "N" uses one of them. DEALSTATE
                ' and DOCSTATE are a single character each.
                .Name = "BOOKSTATE" : .FType = SAFDataType.SAFSTRING : .Size = 2 : .DefaultValue = "N" : .Attributes(ISAFFieldAttributeEnum.saRequired) = True : .Attributes(ISAFFieldAttributeEnum.saMandatory) = True
            End With
            .Add(fld)
            fld = .newField
            With fld
                ' DEALDATE and DOCDATE are the only date fields with an index.
                .Name = "DEALDATE" : .FType = SAFDataType.SAFDATE : .Attributes(ISAFFieldAttributeEnum.saRequired) = True : .Attributes(ISAFFieldAttributeEnum.saMandatory) = True : .IndexType = IndexTypeEnum.saIndexType1
            End With
            .Add(fld)
            fld = .newField
            With fld
                ' Single character wide, so a state code longer than one character needs this Size
                ' raised.
                .Name = "DEALSTATE" : .FType = SAFDataType.SAFSTRING : .Size = 1 : .Attributes(ISAFFieldAttributeEnum.saRequired) = True : .Attributes(ISAFFieldAttributeEnum.saMandatory) = True
            End With
            .Add(fld)
            fld = .newField
            With fld
                ' DESCRIPTION and EXPLANATION are the two blob columns after SYS_FLAGS. They carry
                ' saRequired and saMandatory together, unlike the blob columns before SYS_FLAGS,
                ' which carry saRequired alone. Moving a blob between the two groups changes its
                ' flags, not just its position.
                .Name = "DESCRIPTION" : .FType = SAFDataType.SAFBLOB : .Attributes(ISAFFieldAttributeEnum.saRequired) = True : .Attributes(ISAFFieldAttributeEnum.saMandatory) = True
            End With
            .Add(fld)
            fld = .newField
            With fld
                .Name = "DOCDATE" : .FType = SAFDataType.SAFDATE : .Attributes(ISAFFieldAttributeEnum.saRequired) = True : .Attributes(ISAFFieldAttributeEnum.saMandatory) = True : .IndexType = IndexTypeEnum.saIndexType1
            End With
            .Add(fld)
            fld = .newField
            With fld
                ' DOCGUID is both a key column and indexed, unlike ID, which sets no IndexType.
                .Name = "DOCGUID" : .FType = SAFDataType.SAFGUID : .Attributes(ISAFFieldAttributeEnum.saPrimeryKey) = True : .Attributes(ISAFFieldAttributeEnum.saMandatory) = True : .IndexType = IndexTypeEnum.saIndexType1
            End With
            .Add(fld)
            fld = .newField
            With fld
                ' DOCNAME is indexed, while DOCNO, the integer beside it, is not. A lookup by
                ' DOCNO alone therefore has no index of its own in this layout. DOCNAME's Size of
                ' 20 also limits any name stored in it, including the literal used in the doc
                ' class filter at the end.
                .Name = "DOCNAME" : .FType = SAFDataType.SAFSTRING : .Size = 20 : .Attributes(ISAFFieldAttributeEnum.saRequired) = True : .Attributes(ISAFFieldAttributeEnum.saMandatory) = True : .IndexType = IndexTypeEnum.saIndexType1
            End With
            .Add(fld)
            fld = .newField
            With fld
                .Name = "DOCNO" : .FType = SAFDataType.SAFINT : .Attributes(ISAFFieldAttributeEnum.saRequired) = True : .Attributes(ISAFFieldAttributeEnum.saMandatory) = True
            End With
            .Add(fld)
            fld = .newField
            With fld
                ' DOCSTATE is the last of the three state strings, after BOOKSTATE and DEALSTATE.
                ' Only BOOKSTATE is given a default, so this method sets no starting value for
                ' DEALSTATE or DOCSTATE. Both are also one character wide, against BOOKSTATE's
                ' two.
                .Name = "DOCSTATE" : .FType = SAFDataType.SAFSTRING : .Size = 1 : .Attributes(ISAFFieldAttributeEnum.saRequired) = True : .Attributes(ISAFFieldAttributeEnum.saMandatory) = True
            End With
            .Add(fld)
            fld = .newField
            With fld
                ' Exchange rates use the currency type, while the amount fields use float. The
                ' REXCHANGERATE pair further down uses the same type but is flagged as key instead
                ' of required.
                .Name = "EXCHANGERATE" : .FType = SAFDataType.SAFCURRENCY : .Attributes(ISAFFieldAttributeEnum.saRequired) = True : .Attributes(ISAFFieldAttributeEnum.saMandatory) = True
            End With
            .Add(fld)
            fld = .newField
            With fld
                ' EXCHANGERATEREF pairs with EXCHANGERATE in the same way the REF amounts pair
                ' with the plain ones. There is no BASE rate, though, so the rates come as a pair
                ' while the amounts come as triples.
                .Name = "EXCHANGERATEREF" : .FType = SAFDataType.SAFCURRENCY : .Attributes(ISAFFieldAttributeEnum.saRequired) = True : .Attributes(ISAFFieldAttributeEnum.saMandatory) = True
            End With
            .Add(fld)
            fld = .newField
            With fld
                .Name = "EXPLANATION" : .FType = SAFDataType.SAFBLOB : .Attributes(ISAFFieldAttributeEnum.saRequired) = True : .Attributes(ISAFFieldAttributeEnum.saMandatory) = True
            End With
            .Add(fld)
            fld = .newField
            With fld
                ' EXTERNALID and SOURCEDOCNO share size 127 and are the only fields flagged
                ' saProtected.
                .Name = "EXTERNALID" : .FType = SAFDataType.SAFSTRING : .Size = 127 : .Attributes(ISAFFieldAttributeEnum.saProtected) = True : .Attributes(ISAFFieldAttributeEnum.saRequired) = True : .Attributes(ISAFFieldAttributeEnum.saMandatory) = True
            End With
            .Add(fld)
            fld = .newField
            With fld
                ' GROSS_NET, ISAPPROXIMATED and ISCHANGED are booleans with the same required and
                ' mandatory flags. ISAPPROXIMATED sits beside the APPROXDIFFERENCE triple only by
                ' name. Nothing in this method makes either one depend on the other.
                .Name = "GROSS_NET" : .FType = SAFDataType.SAFBOOL : .Attributes(ISAFFieldAttributeEnum.saRequired) = True : .Attributes(ISAFFieldAttributeEnum.saMandatory) = True
            End With
            .Add(fld)
            fld = .newField
            With fld
                .Name = "ISAPPROXIMATED" : .FType = SAFDataType.SAFBOOL : .Attributes(ISAFFieldAttributeEnum.saRequired) = True : .Attributes(ISAFFieldAttributeEnum.saMandatory) = True
            End With
            .Add(fld)
            fld = .newField
            With fld
                ' ISCERTIFIED is the only field flagged saVirtual. It still keeps the required and
                ' mandatory flags like its neighbours.
                .Name = "ISCERTIFIED" : .Attributes(ISAFFieldAttributeEnum.saVirtual) = True : .FType = SAFDataType.SAFBOOL : .Attributes(ISAFFieldAttributeEnum.saRequired) = True : .Attributes(ISAFFieldAttributeEnum.saMandatory) = True
            End With
            .Add(fld)
            fld = .newField
            With fld
                .Name = "ISCHANGED" : .FType = SAFDataType.SAFBOOL : .Attributes(ISAFFieldAttributeEnum.saRequired) = True : .Attributes(ISAFFieldAttributeEnum.saMandatory) = True
            End With
            .Add(fld)
            fld = .newField
            With fld
                ' PENALTYPERCENT is the only percent-typed field.
                .Name = "PENALTYPERCENT" : .FType = SAFDataType.SAFPERCENT : .Attributes(ISAFFieldAttributeEnum.saRequired) = True : .Attributes(ISAFFieldAttributeEnum.saMandatory) = True
            End With
            .Add(fld)
            fld = .newField
            With fld
                ' PROMPTDATE has the same type and flags as DEALDATE and DOCDATE but no IndexType.
                ' A search on PROMPTDATE therefore gets no index from this layout, even though it
                ' is required and mandatory like those two.
                .Name = "PROMPTDATE" : .FType = SAFDataType.SAFDATE : .Attributes(ISAFFieldAttributeEnum.saRequired) = True : .Attributes(ISAFFieldAttributeEnum.saMandatory) = True
            End With
            .Add(fld)
            fld = .newField
            With fld
                ' REFERENCENO and DOCNAME are both 20 characters wide and indexed.
                .Name = "REFERENCENO" : .FType = SAFDataType.SAFSTRING : .Size = 20 : .Attributes(ISAFFieldAttributeEnum.saRequired) = True : .Attributes(ISAFFieldAttributeEnum.saMandatory) = True : .IndexType = IndexTypeEnum.saIndexType1
            End With
            .Add(fld)
            fld = .newField
            With fld
                ' REXCHANGERATE has saPrimeryKey and saMandatory but no saRequired, the same two
                ' flags that SYS_FLAGS and TS carry. Any selection of fields by saRequired leaves
                ' out both REXCHANGERATE columns, while it includes both EXCHANGERATE columns.
                .Name = "REXCHANGERATE" : .FType = SAFDataType.SAFCURRENCY : .Attributes(ISAFFieldAttributeEnum.saPrimeryKey) = True : .Attributes(ISAFFieldAttributeEnum.saMandatory) = True
            End With
            .Add(fld)
            fld = .newField
            With fld
                .Name = "REXCHANGERATEREF" : .FType = SAFDataType.SAFCURRENCY : .Attributes(ISAFFieldAttributeEnum.saPrimeryKey) = True : .Attributes(ISAFFieldAttributeEnum.saMandatory) = True
            End With
            .Add(fld)
            fld = .newField
            With fld
                ' SOURCEDOCNO matches EXTERNALID in type, in its Size of 127 and in flags, but it
                ' adds an index. Of the two protected fields, only SOURCEDOCNO is indexed.
                .Name = "SOURCEDOCNO" : .FType = SAFDataType.SAFSTRING : .Size = 127 : .Attributes(ISAFFieldAttributeEnum.saProtected) = True : .Attributes(ISAFFieldAttributeEnum.saRequired) = True : .Attributes(ISAFFieldAttributeEnum.saMandatory) = True : .IndexType = IndexTypeEnum.saIndexType1
            End With
            .Add(fld)
            fld = .newField
            With fld
                ' Each amount comes as a triple of plain, BASE and REF, as APPROXDIFFERENCE does
                ' above. All three are float, required and mandatory.
                .Name = "TAXAMOUNT" : .FType = SAFDataType.SAFFLOAT : .Attributes(ISAFFieldAttributeEnum.saRequired) = True : .Attributes(ISAFFieldAttributeEnum.saMandatory) = True
            End With
            .Add(fld)
            fld = .newField
            With fld
                .Name = "TAXAMOUNTBASE" : .FType = SAFDataType.SAFFLOAT : .Attributes(ISAFFieldAttributeEnum.saRequired) = True : .Attributes(ISAFFieldAttributeEnum.saMandatory) = True
            End With
            .Add(fld)
            fld = .newField
            With fld
                .Name = "TAXAMOUNTREF" : .FType = SAFDataType.SAFFLOAT : .Attributes(ISAFFieldAttributeEnum.saRequired) = True : .Attributes(ISAFFieldAttributeEnum.saMandatory) = True
            End With
            .Add(fld)
            fld = .newField
            With fld
                .Name = "TOTALAMOUNT" : .FType = SAFDataType.SAFFLOAT : .Attributes(ISAFFieldAttributeEnum.saRequired) = True : .Attributes(ISAFFieldAttributeEnum.saMandatory) = True
            End With
            .Add(fld)
            fld = .newField
            With fld
                .Name = "TOTALAMOUNTBASE" : .FType = SAFDataType.SAFFLOAT : .Attributes(ISAFFieldAttributeEnum.saRequired) = True : .Attributes(ISAFFieldAttributeEnum.saMandatory) = True
            End With
            .Add(fld)
            fld = .newField
            With fld
                .Name = "TOTALAMOUNTREF" : .FType = SAFDataType.SAFFLOAT : .Attributes(ISAFFieldAttributeEnum.saRequired) = True : .Attributes(ISAFFieldAttributeEnum.saMandatory) = True
            End With
            .Add(fld)
            fld = .newField
            With fld
                ' TS is the last scalar field. After it come only integer ID columns, the single
                ' string REFTYPE, and link fields. A new plain data column placed above this line
                ' stays with the other scalars, rather than landing among the key columns or
                ' links.
                .Name = "TS" : .FType = SAFDataType.SAFDATE : .Attributes(ISAFFieldAttributeEnum.saPrimeryKey) = True : .Attributes(ISAFFieldAttributeEnum.saMandatory) = True
            End With
            .Add(fld)
            fld = .newField
            With fld
                ' IDWRPERSON through IDREF are key and SPK columns with an index but without
                ' saMandatory. The ID columns from IDPARTNERBACC onward add saMandatory.
                .Name = "IDWRPERSON" : .FType = SAFDataType.SAFINT : .Attributes(ISAFFieldAttributeEnum.saPrimeryKey) = True : .Attributes(ISAFFieldAttributeEnum.saIsSPK) = True : .IndexType = IndexTypeEnum.saIndexType1
            End With
            .Add(fld)
            fld = .newField
            With fld
                .Name = "IDEXPENSEACCOUNT" : .FType = SAFDataType.SAFINT : .Attributes(ISAFFieldAttributeEnum.saPrimeryKey) = True : .Attributes(ISAFFieldAttributeEnum.saIsSPK) = True : .IndexType = IndexTypeEnum.saIndexType1
            End With
            .Add(fld)
            fld = .newField
            With fld
                .Name = "IDINTERIMACCOUNT" : .FType = SAFDataType.SAFINT : .Attributes(ISAFFieldAttributeEnum.saPrimeryKey) = True : .Attributes(ISAFFieldAttributeEnum.saIsSPK) = True : .IndexType = IndexTypeEnum.saIndexType1
            End With
            .Add(fld)
            fld = .newField
            With fld
                ' IDPAYOUTDOCTYPE and IDPAYOUTDOCSERIES are indexed and lack saMandatory. The
                ' general pair further down, IDGRDOCTYPE and IDGRDOCSERIES, is the other way
                ' round: saMandatory and no index. The two pairs feed separate links to the same
                ' GRDOCTYPE and GRDOCSERIES objects, so a document can point to a different series
                ' for each purpose.
                .Name = "IDPAYOUTDOCTYPE" : .FType = SAFDataType.SAFINT : .Attributes(ISAFFieldAttributeEnum.saPrimeryKey) = True : .Attributes(ISAFFieldAttributeEnum.saIsSPK) = True : .IndexType = IndexTypeEnum.saIndexType1
            End With
            .Add(fld)
            fld = .newField
            With fld
                .Name = "IDPAYOUTDOCSERIES" : .FType = SAFDataType.SAFINT : .Attributes(ISAFFieldAttributeEnum.saPrimeryKey) = True : .Attributes(ISAFFieldAttributeEnum.saIsSPK) = True : .IndexType = IndexTypeEnum.saIndexType1
            End With
            .Add(fld)
            fld = .newField
            With fld
                ' IDREF is the only key column given index type 2. The GDOCUMENT and WDOCUMENTROW
                ' links read their value from it.
                .Name = "IDREF" : .FType = SAFDataType.SAFINT : .Attributes(ISAFFieldAttributeEnum.saPrimeryKey) = True : .Attributes(ISAFFieldAttributeEnum.saIsSPK) = True : .IndexType = IndexTypeEnum.saIndexType2
            End With
            ' IDREF is the last ID column before the first link fields. GDOCUMENT and WDOCUMENTROW
            ' both read it and are declared after it, just as every link in this list comes after
            ' the column it reads, whether that column is ID or one of the ID columns.
            .Add(fld)
            fld = .newField
            With fld
                ' GDOCUMENT reads its key from IDREF, not ID, and is flagged calculated. It is
                ' stored on delete and update but not on insert, unlike most of the child links
                ' further down, which store on insert.
                .Name = "GDOCUMENT" : .FType = SAFDataType.SAFOBJECTLINKEXT : .Attributes(ISAFFieldAttributeEnum.saCalculated) = True : .LinkAttributes = LinkAttributeEnum.saStoreOnDelete + LinkAttributeEnum.saStoreOnUpdate + LinkAttributeEnum.saObjectLink : .LinkQuery = "ID=<?>" : .LinkObject = "GDOCUMENT"
                ' LinkProperty is a member of the field, so this nested With sets Name and Value
                ' on the object fld holds at this point. Its End With comes before the field's own
                ' End With and before Add, so the Name and Value pair is already in place when the
                ' field enters the list.
                With .LinkProperty
                    .Name = "ID" : .Value = "IDREF"
                End With
            End With
            .Add(fld)
            ' Two kinds of link follow. Links flagged saUseField read one of this document's ID
            ' columns through ID=<?>. The rest read the ID of this document against a column of
            ' the target, except GDOCUMENT and WDOCUMENTROW, which read IDREF instead of ID.
            fld = .newField
            With fld
                ' This is the link pattern used from here on. LinkQuery names a column of
                ' LinkObject with the <?> placeholder. LinkProperty.Name repeats that column, and
                ' LinkProperty.Value names a field of this document. Here ID in WRPERSON pairs
                ' with IDWRPERSON, so renaming an ID field means renaming it in Value too.
                .Name = "WRPERSON" : .FType = SAFDataType.SAFOBJECTLINKEXT : .LinkObject = "WRPERSON" : .LinkAttributes = LinkAttributeEnum.saUseField : .LinkQuery = "ID=<?>"
                With .LinkProperty
                    ' Worked case: when IDWRPERSON holds 42, the <?> in ID=<?> stands for 42, so
                    ' the link selects the WRPERSON row whose ID is 42. If IDWRPERSON changes, the
                    ' row this link resolves follows it, as the link keeps no value of its own
                    ' here.
                    .Name = "ID" : .Value = "IDWRPERSON"
                End With
            End With
            .Add(fld)
            fld = .newField
            With fld
                ' Takes its value from IDREF, as GDOCUMENT does, so a change to IDREF affects both
                ' links. Stored on insert and update.
                .Name = "WDOCUMENTROW" : .FType = SAFDataType.SAFOBJECTLINKEXT : .LinkObject = "WDOCUMENTROW" : .LinkAttributes = LinkAttributeEnum.saStoreOnInsert + LinkAttributeEnum.saStoreOnUpdate + LinkAttributeEnum.saObjectLink : .LinkQuery = "IDWDOCUMENT=<?>"
                With .LinkProperty
                    .Name = "IDWDOCUMENT" : .Value = "IDREF"
                End With
            End With
            .Add(fld)
            fld = .newField
            With fld
                ' EXPENSEACCOUNT, INTERIMACCOUNT and BRACCOUNT all point to BRACCOUNT. The field
                ' name, not LinkObject, tells these links apart, and each reads a different ID
                ' column.
                .Name = "EXPENSEACCOUNT" : .FType = SAFDataType.SAFOBJECTLINKEXT : .LinkObject = "BRACCOUNT" : .LinkAttributes = LinkAttributeEnum.saUseField : .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID" : .Value = "IDEXPENSEACCOUNT"
                End With
            End With
            .Add(fld)
            fld = .newField
            With fld
                ' INTERIMACCOUNT, like EXPENSEACCOUNT, sets no saMandatory and no store flag.
                ' saUseField is its only LinkAttributes value, and the same holds for every
                ' forward link in this method. Only the reverse links and the two IDREF links
                ' combine store flags.
                .Name = "INTERIMACCOUNT" : .FType = SAFDataType.SAFOBJECTLINKEXT : .LinkObject = "BRACCOUNT" : .LinkAttributes = LinkAttributeEnum.saUseField : .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID" : .Value = "IDINTERIMACCOUNT"
                End With
            End With
            .Add(fld)
            fld = .newField
            With fld
                ' PAYOUTDOCTYPE and GRDOCTYPE both link to GRDOCTYPE, through IDPAYOUTDOCTYPE and
                ' IDGRDOCTYPE. The two GRDOCSERIES links are split the same way.
                .Name = "PAYOUTDOCTYPE" : .FType = SAFDataType.SAFOBJECTLINKEXT : .LinkObject = "GRDOCTYPE" : .LinkAttributes = LinkAttributeEnum.saUseField : .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID" : .Value = "IDPAYOUTDOCTYPE"
                End With
            End With
            .Add(fld)
            fld = .newField
            With fld
                ' PAYOUTDOCSERIES closes the first group of link fields, which starts at
                ' GDOCUMENT. None of the links in this group sets saMandatory on itself, while
                ' every link from SOURCEDOCVDVROW onward does. A link added here and one added at
                ' the end therefore differ in flags unless set by hand.
                .Name = "PAYOUTDOCSERIES" : .FType = SAFDataType.SAFOBJECTLINKEXT : .LinkObject = "GRDOCSERIES" : .LinkAttributes = LinkAttributeEnum.saUseField : .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID" : .Value = "IDPAYOUTDOCSERIES"
                End With
            End With
            .Add(fld)
            fld = .newField
            With fld
                ' IDPARTNERBACC opens the second block of ID columns, which runs to REFTYPE. The
                ' links for this block follow in the same order as the columns, from PARTNERBACC
                ' to BRACCOUNT, with reverse links placed between some of them. A new ID column
                ' keeps that alignment when its link goes into the matching place.
                .Name = "IDPARTNERBACC" : .FType = SAFDataType.SAFINT : .Attributes(ISAFFieldAttributeEnum.saPrimeryKey) = True : .Attributes(ISAFFieldAttributeEnum.saIsSPK) = True : .Attributes(ISAFFieldAttributeEnum.saMandatory) = True
            End With
            .Add(fld)
            fld = .newField
            With fld
                .Name = "IDOWNERBACC" : .FType = SAFDataType.SAFINT : .Attributes(ISAFFieldAttributeEnum.saPrimeryKey) = True : .Attributes(ISAFFieldAttributeEnum.saIsSPK) = True : .Attributes(ISAFFieldAttributeEnum.saMandatory) = True
            End With
            .Add(fld)
            fld = .newField
            With fld
                .Name = "IDGRDOCSERIES" : .FType = SAFDataType.SAFINT : .Attributes(ISAFFieldAttributeEnum.saPrimeryKey) = True : .Attributes(ISAFFieldAttributeEnum.saIsSPK) = True : .Attributes(ISAFFieldAttributeEnum.saMandatory) = True
            End With
            .Add(fld)
            fld = .newField
            With fld
                .Name = "IDGRDOCTYPE" : .FType = SAFDataType.SAFINT : .Attributes(ISAFFieldAttributeEnum.saPrimeryKey) = True : .Attributes(ISAFFieldAttributeEnum.saIsSPK) = True : .Attributes(ISAFFieldAttributeEnum.saMandatory) = True
            End With
            .Add(fld)
            fld = .newField
            With fld
                ' There are five GA register ID columns and five GB register ID columns, numbered
                ' 1 to 5. They are declared in the same order as the GAREGISTER and GBREGISTER
                ' links below, each with identical key, SPK and mandatory flags and no index.
                .Name = "IDGAREGISTER1" : .FType = SAFDataType.SAFINT : .Attributes(ISAFFieldAttributeEnum.saPrimeryKey) = True : .Attributes(ISAFFieldAttributeEnum.saIsSPK) = True : .Attributes(ISAFFieldAttributeEnum.saMandatory) = True
            End With
            .Add(fld)
            fld = .newField
            With fld
                .Name = "IDGAREGISTER2" : .FType = SAFDataType.SAFINT : .Attributes(ISAFFieldAttributeEnum.saPrimeryKey) = True : .Attributes(ISAFFieldAttributeEnum.saIsSPK) = True : .Attributes(ISAFFieldAttributeEnum.saMandatory) = True
            End With
            .Add(fld)
            fld = .newField
            With fld
                .Name = "IDGAREGISTER3" : .FType = SAFDataType.SAFINT : .Attributes(ISAFFieldAttributeEnum.saPrimeryKey) = True : .Attributes(ISAFFieldAttributeEnum.saIsSPK) = True : .Attributes(ISAFFieldAttributeEnum.saMandatory) = True
            End With
            .Add(fld)
            fld = .newField
            With fld
                .Name = "IDGAREGISTER4" : .FType = SAFDataType.SAFINT : .Attributes(ISAFFieldAttributeEnum.saPrimeryKey) = True : .Attributes(ISAFFieldAttributeEnum.saIsSPK) = True : .Attributes(ISAFFieldAttributeEnum.saMandatory) = True
            End With
            .Add(fld)
            fld = .newField
            With fld
                .Name = "IDGAREGISTER5" : .FType = SAFDataType.SAFINT : .Attributes(ISAFFieldAttributeEnum.saPrimeryKey) = True : .Attributes(ISAFFieldAttributeEnum.saIsSPK) = True : .Attributes(ISAFFieldAttributeEnum.saMandatory) = True
            End With
            .Add(fld)
            fld = .newField
            With fld
                .Name = "IDGBREGISTER1" : .FType = SAFDataType.SAFINT : .Attributes(ISAFFieldAttributeEnum.saPrimeryKey) = True : .Attributes(ISAFFieldAttributeEnum.saIsSPK) = True : .Attributes(ISAFFieldAttributeEnum.saMandatory) = True
            End With
            .Add(fld)
            fld = .newField
            With fld
                .Name = "IDGBREGISTER2" : .FType = SAFDataType.SAFINT : .Attributes(ISAFFieldAttributeEnum.saPrimeryKey) = True : .Attributes(ISAFFieldAttributeEnum.saIsSPK) = True : .Attributes(ISAFFieldAttributeEnum.saMandatory) = True
            End With
            .Add(fld)
            fld = .newField
            With fld
                .Name = "IDGBREGISTER3" : .FType = SAFDataType.SAFINT : .Attributes(ISAFFieldAttributeEnum.saPrimeryKey) = True : .Attributes(ISAFFieldAttributeEnum.saIsSPK) = True : .Attributes(ISAFFieldAttributeEnum.saMandatory) = True
            End With
            .Add(fld)
            fld = .newField
            With fld
                .Name = "IDGBREGISTER4" : .FType = SAFDataType.SAFINT : .Attributes(ISAFFieldAttributeEnum.saPrimeryKey) = True : .Attributes(ISAFFieldAttributeEnum.saIsSPK) = True : .Attributes(ISAFFieldAttributeEnum.saMandatory) = True
            End With
            .Add(fld)
            fld = .newField
            With fld
                .Name = "IDGBREGISTER5" : .FType = SAFDataType.SAFINT : .Attributes(ISAFFieldAttributeEnum.saPrimeryKey) = True : .Attributes(ISAFFieldAttributeEnum.saIsSPK) = True : .Attributes(ISAFFieldAttributeEnum.saMandatory) = True
            End With
            .Add(fld)
            fld = .newField
            With fld
                .Name = "IDDRSTORE" : .FType = SAFDataType.SAFINT : .Attributes(ISAFFieldAttributeEnum.saPrimeryKey) = True : .Attributes(ISAFFieldAttributeEnum.saIsSPK) = True : .Attributes(ISAFFieldAttributeEnum.saMandatory) = True
            End With
            .Add(fld)
            fld = .newField
            With fld
                .Name = "IDGRDEPARTMENT" : .FType = SAFDataType.SAFINT : .Attributes(ISAFFieldAttributeEnum.saPrimeryKey) = True : .Attributes(ISAFFieldAttributeEnum.saIsSPK) = True : .Attributes(ISAFFieldAttributeEnum.saMandatory) = True
            End With
            .Add(fld)
            fld = .newField
            With fld
                .Name = "IDGRPROJECT" : .FType = SAFDataType.SAFINT : .Attributes(ISAFFieldAttributeEnum.saPrimeryKey) = True : .Attributes(ISAFFieldAttributeEnum.saIsSPK) = True : .Attributes(ISAFFieldAttributeEnum.saMandatory) = True
            End With
            .Add(fld)
            fld = .newField
            With fld
                .Name = "IDGRTAX" : .FType = SAFDataType.SAFINT : .Attributes(ISAFFieldAttributeEnum.saPrimeryKey) = True : .Attributes(ISAFFieldAttributeEnum.saIsSPK) = True : .Attributes(ISAFFieldAttributeEnum.saMandatory) = True
            End With
            .Add(fld)
            fld = .newField
            With fld
                .Name = "IDGRCURRENCY" : .FType = SAFDataType.SAFINT : .Attributes(ISAFFieldAttributeEnum.saPrimeryKey) = True : .Attributes(ISAFFieldAttributeEnum.saIsSPK) = True : .Attributes(ISAFFieldAttributeEnum.saMandatory) = True
            End With
            .Add(fld)
            fld = .newField
            With fld
                .Name = "IDSAFUSER" : .FType = SAFDataType.SAFINT : .Attributes(ISAFFieldAttributeEnum.saPrimeryKey) = True : .Attributes(ISAFFieldAttributeEnum.saIsSPK) = True : .Attributes(ISAFFieldAttributeEnum.saMandatory) = True
            End With
            .Add(fld)
            fld = .newField
            With fld
                ' IDOWNER, IDPARTNER and IDGRCOMPANY are read by three links that all target
                ' GRCOMPANY. Only IDPARTNER and IDGRCOMPANY are indexed, so a search by IDOWNER
                ' gets no index from this layout, although it points to the same kind of row.
                .Name = "IDOWNER" : .FType = SAFDataType.SAFINT : .Attributes(ISAFFieldAttributeEnum.saPrimeryKey) = True : .Attributes(ISAFFieldAttributeEnum.saIsSPK) = True : .Attributes(ISAFFieldAttributeEnum.saMandatory) = True
            End With
            .Add(fld)
            fld = .newField
            With fld
                .Name = "IDPARTNER" : .FType = SAFDataType.SAFINT : .Attributes(ISAFFieldAttributeEnum.saPrimeryKey) = True : .Attributes(ISAFFieldAttributeEnum.saIsSPK) = True : .Attributes(ISAFFieldAttributeEnum.saMandatory) = True : .IndexType = IndexTypeEnum.saIndexType1
            End With
            .Add(fld)
            fld = .newField
            With fld
                .Name = "IDGRCOMPANY" : .FType = SAFDataType.SAFINT : .Attributes(ISAFFieldAttributeEnum.saPrimeryKey) = True : .Attributes(ISAFFieldAttributeEnum.saIsSPK) = True : .Attributes(ISAFFieldAttributeEnum.saMandatory) = True : .IndexType = IndexTypeEnum.saIndexType1
            End With
            .Add(fld)
            fld = .newField
            With fld
                ' IDWORKER and IDEREMPLOYEE both hold IDs that the WORKER and EREMPLOYEE links
                ' look up in the EREMPLOYEE object. Neither column is indexed, unlike IDWRPERSON
                ' in the first group.
                .Name = "IDWORKER" : .FType = SAFDataType.SAFINT : .Attributes(ISAFFieldAttributeEnum.saPrimeryKey) = True : .Attributes(ISAFFieldAttributeEnum.saIsSPK) = True : .Attributes(ISAFFieldAttributeEnum.saMandatory) = True
            End With
            .Add(fld)
            fld = .newField
            With fld
                .Name = "IDEREMPLOYEE" : .FType = SAFDataType.SAFINT : .Attributes(ISAFFieldAttributeEnum.saPrimeryKey) = True : .Attributes(ISAFFieldAttributeEnum.saIsSPK) = True : .Attributes(ISAFFieldAttributeEnum.saMandatory) = True
            End With
            .Add(fld)
            fld = .newField
            With fld
                .Name = "IDGDCONTRACT" : .FType = SAFDataType.SAFINT : .Attributes(ISAFFieldAttributeEnum.saPrimeryKey) = True : .Attributes(ISAFFieldAttributeEnum.saIsSPK) = True : .Attributes(ISAFFieldAttributeEnum.saMandatory) = True
            End With
            .Add(fld)
            fld = .newField
            With fld
                .Name = "IDSAFFILE" : .FType = SAFDataType.SAFINT : .Attributes(ISAFFieldAttributeEnum.saPrimeryKey) = True : .Attributes(ISAFFieldAttributeEnum.saIsSPK) = True : .Attributes(ISAFFieldAttributeEnum.saMandatory) = True
            End With
            .Add(fld)
            fld = .newField
            With fld
                ' Within this group, IDBRACCOUNT, IDPARTNER and IDGRCOMPANY are the only key
                ' columns that also get an index.
                .Name = "IDBRACCOUNT" : .FType = SAFDataType.SAFINT : .Attributes(ISAFFieldAttributeEnum.saPrimeryKey) = True : .Attributes(ISAFFieldAttributeEnum.saIsSPK) = True : .Attributes(ISAFFieldAttributeEnum.saMandatory) = True : .IndexType = IndexTypeEnum.saIndexType1
            End With
            .Add(fld)
            fld = .newField
            With fld
                ' REFTYPE is the only string among the key columns, at 30 characters wide.
                .Name = "REFTYPE" : .FType = SAFDataType.SAFSTRING : .Size = 30 : .Attributes(ISAFFieldAttributeEnum.saPrimeryKey) = True : .Attributes(ISAFFieldAttributeEnum.saIsSPK) = True : .IndexType = IndexTypeEnum.saIndexType1 : .Attributes(ISAFFieldAttributeEnum.saMandatory) = True
            End With
            ' No LinkProperty.Value in this method names REFTYPE. Unlike the integer ID columns
            ' around it, REFTYPE is therefore not read by any link declared here. Its key, SPK,
            ' mandatory and index flags are its only ties to the rest of the layout.
            .Add(fld)
            fld = .newField
            With fld
                ' This is a reverse link: it matches VDVOUCHERROW rows whose IDSOURCEDOC equals
                ' this document's ID. It is stored on insert only and carries no saObjectLink
                ' flag.
                .Name = "SOURCEDOCVDVROW" : .FType = SAFDataType.SAFOBJECTLINKEXT : .Attributes(ISAFFieldAttributeEnum.saMandatory) = True : .LinkObject = "VDVOUCHERROW" : .LinkAttributes = LinkAttributeEnum.saStoreOnInsert : .LinkQuery = "IDSOURCEDOC=<?>"
                With .LinkProperty
                    ' Worked case: with this document's ID at 7, the <?> in IDSOURCEDOC=<?> stands
                    ' for 7, so the link matches VDVOUCHERROW rows whose IDSOURCEDOC is 7.
                    ' BDBOOKINGORDER and SOURCEDOCSAFBT use the same IDSOURCEDOC match against
                    ' other objects.
                    .Name = "IDSOURCEDOC" : .Value = "ID"
                End With
            End With
            .Add(fld)
            fld = .newField
            With fld
                ' OWNERBACC and PARTNERBACC both target GRBANKACCOUNT and differ only in the ID
                ' field they read.
                .Name = "PARTNERBACC" : .FType = SAFDataType.SAFOBJECTLINKEXT : .Attributes(ISAFFieldAttributeEnum.saMandatory) = True : .LinkObject = "GRBANKACCOUNT" : .LinkAttributes = LinkAttributeEnum.saUseField : .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID" : .Value = "IDPARTNERBACC"
                End With
            End With
            .Add(fld)
            fld = .newField
            With fld
                .Name = "OWNERBACC" : .FType = SAFDataType.SAFOBJECTLINKEXT : .Attributes(ISAFFieldAttributeEnum.saMandatory) = True : .LinkObject = "GRBANKACCOUNT" : .LinkAttributes = LinkAttributeEnum.saUseField : .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID" : .Value = "IDOWNERBACC"
                End With
            End With
            .Add(fld)
            fld = .newField
            With fld
                .Name = "GRDOCSERIES" : .FType = SAFDataType.SAFOBJECTLINKEXT : .Attributes(ISAFFieldAttributeEnum.saMandatory) = True : .LinkObject = "GRDOCSERIES" : .LinkAttributes = LinkAttributeEnum.saUseField : .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID" : .Value = "IDGRDOCSERIES"
                End With
            End With
            .Add(fld)
            fld = .newField
            With fld
                .Name = "GRDOCTYPE" : .FType = SAFDataType.SAFOBJECTLINKEXT : .Attributes(ISAFFieldAttributeEnum.saMandatory) = True : .LinkObject = "GRDOCTYPE" : .LinkAttributes = LinkAttributeEnum.saUseField : .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID" : .Value = "IDGRDOCTYPE"
                End With
            End With
            .Add(fld)
            fld = .newField
            With fld
                ' LinkAttributes flags are combined with +, which adds the enum values as numbers.
                ' Listing one flag twice would give a different value from the intended set.
                .Name = "GRCOMMENT" : .FType = SAFDataType.SAFOBJECTLINKEXT : .Attributes(ISAFFieldAttributeEnum.saMandatory) = True : .LinkObject = "GRCOMMENT" : .LinkAttributes = LinkAttributeEnum.saStoreOnInsert + LinkAttributeEnum.saObjectLink : .LinkQuery = "IDGDOCUMENT=<?>"
                ' GRCOMMENT, GDTAX, SAFBTRANSACTION, DDSTOREDROW and SAFNOTEROW all match a target
                ' column named IDGDOCUMENT against this document's ID. A change to how ID is named
                ' or typed reaches all five links at once.
                With .LinkProperty
                    .Name = "IDGDOCUMENT" : .Value = "ID"
                End With
            End With
            .Add(fld)
            fld = .newField
            With fld
                ' PREVDOCREL and NEXTDOCREL target the same GDOCREL object. This one matches
                ' IDPREVDOC against this document's ID, and the next one matches IDNEXTDOC.
                .Name = "PREVDOCREL" : .FType = SAFDataType.SAFOBJECTLINKEXT : .Attributes(ISAFFieldAttributeEnum.saMandatory) = True : .LinkObject = "GDOCREL" : .LinkAttributes = LinkAttributeEnum.saStoreOnInsert + LinkAttributeEnum.saObjectLink : .LinkQuery = "IDPREVDOC=<?>"
                With .LinkProperty
                    .Name = "IDPREVDOC" : .Value = "ID"
                End With
            End With
            .Add(fld)
            fld = .newField
            With fld
                ' Worked case: with ID at 7, PREVDOCREL matches GDOCREL rows whose IDPREVDOC is 7,
                ' and this link matches rows whose IDNEXTDOC is 7. A relation row whose IDPREVDOC
                ' and IDNEXTDOC were both 7 would appear through both links.
                .Name = "NEXTDOCREL" : .FType = SAFDataType.SAFOBJECTLINKEXT : .Attributes(ISAFFieldAttributeEnum.saMandatory) = True : .LinkObject = "GDOCREL" : .LinkAttributes = LinkAttributeEnum.saStoreOnInsert + LinkAttributeEnum.saObjectLink : .LinkQuery = "IDNEXTDOC=<?>"
                With .LinkProperty
                    .Name = "IDNEXTDOC" : .Value = "ID"
                End With
            End With
            .Add(fld)
            fld = .newField
            With fld
                ' GDTAX is a reverse link to the GDTAX object on IDGDOCUMENT, while GRTAX further
                ' down is a forward link through IDGRTAX. The two names differ by one letter but
                ' point to different objects and use opposite link directions.
                .Name = "GDTAX" : .FType = SAFDataType.SAFOBJECTLINKEXT : .Attributes(ISAFFieldAttributeEnum.saMandatory) = True : .LinkObject = "GDTAX" : .LinkAttributes = LinkAttributeEnum.saStoreOnInsert + LinkAttributeEnum.saObjectLink : .LinkQuery = "IDGDOCUMENT=<?>"
                With .LinkProperty
                    .Name = "IDGDOCUMENT" : .Value = "ID"
                End With
            End With
            .Add(fld)
            fld = .newField
            With fld
                ' JOURNALENTRY is stored on delete only, while TJOURNALENTRY below is stored on
                ' insert. Both match IDDOC against ID but target different objects, BBOOKING and
                ' BTBOOKING.
                .Name = "JOURNALENTRY" : .FType = SAFDataType.SAFOBJECTLINKEXT : .Attributes(ISAFFieldAttributeEnum.saMandatory) = True : .LinkObject = "BBOOKING" : .LinkAttributes = LinkAttributeEnum.saStoreOnDelete + LinkAttributeEnum.saObjectLink : .LinkQuery = "IDDOC=<?>"
                With .LinkProperty
                    .Name = "IDDOC" : .Value = "ID"
                End With
            End With
            .Add(fld)
            fld = .newField
            With fld
                ' GAREGISTER1 to 5 and GBREGISTER1 to 5 each link to the object of the same name.
                ' Each needs the matching numbered ID column declared above.
                .Name = "GAREGISTER1" : .FType = SAFDataType.SAFOBJECTLINKEXT : .Attributes(ISAFFieldAttributeEnum.saMandatory) = True : .LinkObject = "GAREGISTER1" : .LinkAttributes = LinkAttributeEnum.saUseField : .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID" : .Value = "IDGAREGISTER1"
                End With
            End With
            .Add(fld)
            fld = .newField
            With fld
                .Name = "GAREGISTER2" : .FType = SAFDataType.SAFOBJECTLINKEXT : .Attributes(ISAFFieldAttributeEnum.saMandatory) = True : .LinkObject = "GAREGISTER2" : .LinkAttributes = LinkAttributeEnum.saUseField : .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID" : .Value = "IDGAREGISTER2"
                End With
            End With
            .Add(fld)
            fld = .newField
            With fld
                .Name = "GAREGISTER3" : .FType = SAFDataType.SAFOBJECTLINKEXT : .Attributes(ISAFFieldAttributeEnum.saMandatory) = True : .LinkObject = "GAREGISTER3" : .LinkAttributes = LinkAttributeEnum.saUseField : .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID" : .Value = "IDGAREGISTER3"
                End With
            End With
            .Add(fld)
            fld = .newField
            With fld
                .Name = "GAREGISTER4" : .FType = SAFDataType.SAFOBJECTLINKEXT : .Attributes(ISAFFieldAttributeEnum.saMandatory) = True : .LinkObject = "GAREGISTER4" : .LinkAttributes = LinkAttributeEnum.saUseField : .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID" : .Value = "IDGAREGISTER4"
                End With
            End With
            .Add(fld)
            fld = .newField
            With fld
                .Name = "GAREGISTER5" : .FType = SAFDataType.SAFOBJECTLINKEXT : .Attributes(ISAFFieldAttributeEnum.saMandatory) = True : .LinkObject = "GAREGISTER5" : .LinkAttributes = LinkAttributeEnum.saUseField : .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID" : .Value = "IDGAREGISTER5"
                End With
            End With
            .Add(fld)
            fld = .newField
            With fld
                .Name = "GBREGISTER1" : .FType = SAFDataType.SAFOBJECTLINKEXT : .Attributes(ISAFFieldAttributeEnum.saMandatory) = True : .LinkObject = "GBREGISTER1" : .LinkAttributes = LinkAttributeEnum.saUseField : .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID" : .Value = "IDGBREGISTER1"
                End With
            End With
            .Add(fld)
            fld = .newField
            With fld
                .Name = "GBREGISTER2" : .FType = SAFDataType.SAFOBJECTLINKEXT : .Attributes(ISAFFieldAttributeEnum.saMandatory) = True : .LinkObject = "GBREGISTER2" : .LinkAttributes = LinkAttributeEnum.saUseField : .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID" : .Value = "IDGBREGISTER2"
                End With
            End With
            .Add(fld)
            fld = .newField
            With fld
                .Name = "GBREGISTER3" : .FType = SAFDataType.SAFOBJECTLINKEXT : .Attributes(ISAFFieldAttributeEnum.saMandatory) = True : .LinkObject = "GBREGISTER3" : .LinkAttributes = LinkAttributeEnum.saUseField : .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID" : .Value = "IDGBREGISTER3"
                End With
            End With
            .Add(fld)
            fld = .newField
            With fld
                .Name = "GBREGISTER4" : .FType = SAFDataType.SAFOBJECTLINKEXT : .Attributes(ISAFFieldAttributeEnum.saMandatory) = True : .LinkObject = "GBREGISTER4" : .LinkAttributes = LinkAttributeEnum.saUseField : .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID" : .Value = "IDGBREGISTER4"
                End With
            End With
            .Add(fld)
            fld = .newField
            With fld
                .Name = "GBREGISTER5" : .FType = SAFDataType.SAFOBJECTLINKEXT : .Attributes(ISAFFieldAttributeEnum.saMandatory) = True : .LinkObject = "GBREGISTER5" : .LinkAttributes = LinkAttributeEnum.saUseField : .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID" : .Value = "IDGBREGISTER5"
                End With
            End With
            .Add(fld)
            fld = .newField
            With fld
                ' From DRSTORE to BRACCOUNT, each forward link's field name equals its LinkObject
                ' except OWNER, PARTNER and WORKER. For those three, only the ID column in
                ' LinkProperty.Value tells them apart from GRCOMPANY and EREMPLOYEE.
                .Name = "DRSTORE" : .FType = SAFDataType.SAFOBJECTLINKEXT : .Attributes(ISAFFieldAttributeEnum.saMandatory) = True : .LinkObject = "DRSTORE" : .LinkAttributes = LinkAttributeEnum.saUseField : .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID" : .Value = "IDDRSTORE"
                End With
            End With
            .Add(fld)
            fld = .newField
            With fld
                .Name = "GRDEPARTMENT" : .FType = SAFDataType.SAFOBJECTLINKEXT : .Attributes(ISAFFieldAttributeEnum.saMandatory) = True : .LinkObject = "GRDEPARTMENT" : .LinkAttributes = LinkAttributeEnum.saUseField : .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID" : .Value = "IDGRDEPARTMENT"
                End With
            End With
            .Add(fld)
            fld = .newField
            With fld
                .Name = "GRPROJECT" : .FType = SAFDataType.SAFOBJECTLINKEXT : .Attributes(ISAFFieldAttributeEnum.saMandatory) = True : .LinkObject = "GRPROJECT" : .LinkAttributes = LinkAttributeEnum.saUseField : .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID" : .Value = "IDGRPROJECT"
                End With
            End With
            .Add(fld)
            fld = .newField
            With fld
                .Name = "GRTAX" : .FType = SAFDataType.SAFOBJECTLINKEXT : .Attributes(ISAFFieldAttributeEnum.saMandatory) = True : .LinkObject = "GRTAX" : .LinkAttributes = LinkAttributeEnum.saUseField : .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID" : .Value = "IDGRTAX"
                End With
            End With
            .Add(fld)
            fld = .newField
            With fld
                ' GRCURRENCY reads IDGRCURRENCY. The EXCHANGERATE fields above are currency-typed
                ' values, not links. Nothing in this method ties them to the currency row this
                ' link resolves.
                .Name = "GRCURRENCY" : .FType = SAFDataType.SAFOBJECTLINKEXT : .Attributes(ISAFFieldAttributeEnum.saMandatory) = True : .LinkObject = "GRCURRENCY" : .LinkAttributes = LinkAttributeEnum.saUseField : .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID" : .Value = "IDGRCURRENCY"
                End With
            End With
            .Add(fld)
            fld = .newField
            With fld
                .Name = "SAFUSER" : .FType = SAFDataType.SAFOBJECTLINKEXT : .Attributes(ISAFFieldAttributeEnum.saMandatory) = True : .LinkObject = "SAFUSER" : .LinkAttributes = LinkAttributeEnum.saUseField : .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID" : .Value = "IDSAFUSER"
                End With
            End With
            .Add(fld)
            fld = .newField
            With fld
                ' OWNER, PARTNER and GRCOMPANY all target GRCOMPANY through IDOWNER, IDPARTNER and
                ' IDGRCOMPANY.
                .Name = "OWNER" : .FType = SAFDataType.SAFOBJECTLINKEXT : .Attributes(ISAFFieldAttributeEnum.saMandatory) = True : .LinkObject = "GRCOMPANY" : .LinkAttributes = LinkAttributeEnum.saUseField : .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID" : .Value = "IDOWNER"
                End With
            End With
            .Add(fld)
            fld = .newField
            With fld
                .Name = "PARTNER" : .FType = SAFDataType.SAFOBJECTLINKEXT : .Attributes(ISAFFieldAttributeEnum.saMandatory) = True : .LinkObject = "GRCOMPANY" : .LinkAttributes = LinkAttributeEnum.saUseField : .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID" : .Value = "IDPARTNER"
                End With
            End With
            .Add(fld)
            fld = .newField
            With fld
                .Name = "GRCOMPANY" : .FType = SAFDataType.SAFOBJECTLINKEXT : .Attributes(ISAFFieldAttributeEnum.saMandatory) = True : .LinkObject = "GRCOMPANY" : .LinkAttributes = LinkAttributeEnum.saUseField : .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID" : .Value = "IDGRCOMPANY"
                End With
            End With
            .Add(fld)
            fld = .newField
            With fld
                ' WORKER and EREMPLOYEE both target EREMPLOYEE through IDWORKER and IDEREMPLOYEE.
                .Name = "WORKER" : .FType = SAFDataType.SAFOBJECTLINKEXT : .Attributes(ISAFFieldAttributeEnum.saMandatory) = True : .LinkObject = "EREMPLOYEE" : .LinkAttributes = LinkAttributeEnum.saUseField : .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID" : .Value = "IDWORKER"
                End With
            End With
            .Add(fld)
            fld = .newField
            With fld
                ' EREMPLOYEE shares a name prefix with the EREMPLOYEECATIDS blob near the top but
                ' reads only IDEREMPLOYEE. The blob plays no part in this link.
                .Name = "EREMPLOYEE" : .FType = SAFDataType.SAFOBJECTLINKEXT : .Attributes(ISAFFieldAttributeEnum.saMandatory) = True : .LinkObject = "EREMPLOYEE" : .LinkAttributes = LinkAttributeEnum.saUseField : .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID" : .Value = "IDEREMPLOYEE"
                End With
            End With
            .Add(fld)
            fld = .newField
            With fld
                ' BDBOOKINGORDER targets an object named BDBOOKINGO, so here the field name does
                ' not equal the target. Like SOURCEDOCVDVROW and SOURCEDOCSAFBT, it matches
                ' IDSOURCEDOC against ID, stores on insert only and has no saObjectLink.
                .Name = "BDBOOKINGORDER" : .FType = SAFDataType.SAFOBJECTLINKEXT : .Attributes(ISAFFieldAttributeEnum.saMandatory) = True : .LinkObject = "BDBOOKINGO" : .LinkAttributes = LinkAttributeEnum.saStoreOnInsert : .LinkQuery = "IDSOURCEDOC=<?>"
                With .LinkProperty
                    .Name = "IDSOURCEDOC" : .Value = "ID"
                End With
            End With
            .Add(fld)
            fld = .newField
            With fld
                .Name = "TJOURNALENTRY" : .FType = SAFDataType.SAFOBJECTLINKEXT : .Attributes(ISAFFieldAttributeEnum.saMandatory) = True : .LinkObject = "BTBOOKING" : .LinkAttributes = LinkAttributeEnum.saStoreOnInsert + LinkAttributeEnum.saObjectLink : .LinkQuery = "IDDOC=<?>"
                With .LinkProperty
                    .Name = "IDDOC" : .Value = "ID"
                End With
            End With
            .Add(fld)
            fld = .newField
            With fld
                ' SOURCEDOCSAFBT and SAFBTRANSACTION both target SAFBTRANSACTION but match
                ' different columns, IDSOURCEDOC and IDGDOCUMENT. Both store on insert only.
                .Name = "SOURCEDOCSAFBT" : .FType = SAFDataType.SAFOBJECTLINKEXT : .Attributes(ISAFFieldAttributeEnum.saMandatory) = True : .LinkObject = "SAFBTRANSACTION" : .LinkAttributes = LinkAttributeEnum.saStoreOnInsert : .LinkQuery = "IDSOURCEDOC=<?>"
                With .LinkProperty
                    .Name = "IDSOURCEDOC" : .Value = "ID"
                End With
            End With
            .Add(fld)
            fld = .newField
            With fld
                .Name = "SAFBTRANSACTION" : .FType = SAFDataType.SAFOBJECTLINKEXT : .Attributes(ISAFFieldAttributeEnum.saMandatory) = True : .LinkObject = "SAFBTRANSACTION" : .LinkAttributes = LinkAttributeEnum.saStoreOnInsert : .LinkQuery = "IDGDOCUMENT=<?>"
                With .LinkProperty
                    .Name = "IDGDOCUMENT" : .Value = "ID"
                End With
            End With
            .Add(fld)
            fld = .newField
            With fld
                ' GDCONTRACT is a forward link through IDGDCONTRACT, placed among reverse links.
                ' Its position follows the order of its ID column in the second block, not a
                ' grouping by kind of link.
                .Name = "GDCONTRACT" : .FType = SAFDataType.SAFOBJECTLINKEXT : .Attributes(ISAFFieldAttributeEnum.saMandatory) = True : .LinkObject = "GDCONTRACT" : .LinkAttributes = LinkAttributeEnum.saUseField : .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID" : .Value = "IDGDCONTRACT"
                End With
            End With
            .Add(fld)
            fld = .newField
            With fld
                ' DDSTOREDROW and DOCDDSDROW both target DDSTOREDROW. This one matches IDGDOCUMENT
                ' and stores on insert and update. The other matches IDDOC and stores on insert
                ' only.
                .Name = "DDSTOREDROW" : .FType = SAFDataType.SAFOBJECTLINKEXT : .Attributes(ISAFFieldAttributeEnum.saMandatory) = True : .LinkObject = "DDSTOREDROW" : .LinkAttributes = LinkAttributeEnum.saStoreOnInsert + LinkAttributeEnum.saStoreOnUpdate + LinkAttributeEnum.saObjectLink : .LinkQuery = "IDGDOCUMENT=<?>"
                With .LinkProperty
                    .Name = "IDGDOCUMENT" : .Value = "ID"
                End With
            End With
            .Add(fld)
            fld = .newField
            With fld
                ' IDDOC is also the column that JOURNALENTRY and TJOURNALENTRY match. Three links,
                ' to BBOOKING, BTBOOKING and DDSTOREDROW, therefore find their rows by IDDOC equal
                ' to this document's ID, each with its own store flags.
                .Name = "DOCDDSDROW" : .FType = SAFDataType.SAFOBJECTLINKEXT : .Attributes(ISAFFieldAttributeEnum.saMandatory) = True : .LinkObject = "DDSTOREDROW" : .LinkAttributes = LinkAttributeEnum.saStoreOnInsert : .LinkQuery = "IDDOC=<?>"
                With .LinkProperty
                    .Name = "IDDOC" : .Value = "ID"
                End With
            End With
            .Add(fld)
            fld = .newField
            With fld
                ' SAFFILE reads IDSAFFILE. The FILESOURCE string near the top is a separate
                ' column, and this link does not read it.
                .Name = "SAFFILE" : .FType = SAFDataType.SAFOBJECTLINKEXT : .Attributes(ISAFFieldAttributeEnum.saMandatory) = True : .LinkObject = "SAFFILE" : .LinkAttributes = LinkAttributeEnum.saUseField : .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID" : .Value = "IDSAFFILE"
                End With
            End With
            .Add(fld)
            fld = .newField
            With fld
                ' saObjectLink appears only together with a store flag, on GDOCUMENT,
                ' WDOCUMENTROW, GRCOMMENT, PREVDOCREL, NEXTDOCREL, GDTAX, JOURNALENTRY,
                ' TJOURNALENTRY and DDSTOREDROW. SAFNOTEROW, like the other remaining reverse
                ' links, stores on insert without it.
                .Name = "SAFNOTEROW" : .FType = SAFDataType.SAFOBJECTLINKEXT : .Attributes(ISAFFieldAttributeEnum.saMandatory) = True : .LinkObject = "SAFNOTEROW" : .LinkAttributes = LinkAttributeEnum.saStoreOnInsert : .LinkQuery = "IDGDOCUMENT=<?>"
                With .LinkProperty
                    .Name = "IDGDOCUMENT" : .Value = "ID"
                End With
            End With
            .Add(fld)
            fld = .newField
            With fld
                ' DOC1DRAFT and DOC2DRAFT target GDDRAFT through IDCREATEDDOC1 and IDCREATEDDOC2,
                ' each matched against this document's ID.
                .Name = "DOC1DRAFT" : .FType = SAFDataType.SAFOBJECTLINKEXT : .Attributes(ISAFFieldAttributeEnum.saMandatory) = True : .LinkObject = "GDDRAFT" : .LinkAttributes = LinkAttributeEnum.saStoreOnInsert : .LinkQuery = "IDCREATEDDOC1=<?>"
                With .LinkProperty
                    .Name = "IDCREATEDDOC1" : .Value = "ID"
                End With
            End With
            .Add(fld)
            fld = .newField
            With fld
                .Name = "DOC2DRAFT" : .FType = SAFDataType.SAFOBJECTLINKEXT : .Attributes(ISAFFieldAttributeEnum.saMandatory) = True : .LinkObject = "GDDRAFT" : .LinkAttributes = LinkAttributeEnum.saStoreOnInsert : .LinkQuery = "IDCREATEDDOC2=<?>"
                With .LinkProperty
                    .Name = "IDCREATEDDOC2" : .Value = "ID"
                End With
            End With
            .Add(fld)
            fld = .newField
            With fld
                ' BRACCOUNT is the third link to the BRACCOUNT object, after EXPENSEACCOUNT and
                ' INTERIMACCOUNT. It is the only one of the three whose ID column, IDBRACCOUNT,
                ' carries saMandatory.
                .Name = "BRACCOUNT" : .FType = SAFDataType.SAFOBJECTLINKEXT : .Attributes(ISAFFieldAttributeEnum.saMandatory) = True : .LinkObject = "BRACCOUNT" : .LinkAttributes = LinkAttributeEnum.saUseField : .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID" : .Value = "IDBRACCOUNT"
                End With
            End With
            ' This is the last Add. The End With that follows ends the use of mData.Fields, so a
            ' field added after it would need mData.Fields written out again, or a new With block.
            .Add(fld)
        End With

        ' The two assignments below set attributes of mData itself, not of its Fields collection,
        ' so they sit in their own With block once the field list is complete.
        With mData
            ' The doc class filter reads WDocument rows by DocName, while the next line reads the
            ' WDHOLDBACK table. Both strings must change together when the storage moves. The
            ' literal 'WDHoldback' is the class name written out, so renaming the class does not
            ' change it. At 10 characters it fits the 20-character DOCNAME column declared above.
            .Attributes(ISAFObjectAttributeEnum.saDocClass) = "SELECT * FROM WDocument WHERE DocName='WDHoldback'"
            ' This query has no WHERE clause of its own. The DocName condition appears only in the
            ' doc class filter on the previous line.
            .Query = "SELECT * FROM WDHOLDBACK"
        End With
    End Sub

End Class
