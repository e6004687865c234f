' Exposes one document-row record set to COM by wrapping an inner generic data object and
' forwarding most ISAFObject members to it. Setting SAFConnect must come first: on the first
' assignment it creates the inner object, makes this wrapper its Parent and calls InitFields,
' which declares the row's columns, foreign keys and linked objects and sets the base query. Until
' then mData is Nothing and every forwarding member fails. Init orders rows by SortNo then ID, and
' AddNew relies on that order to number each new row one past the last. Execute handles "MoveRow"
' locally and passes other commands through, while Attributes answers a few entries itself and
' delegates the rest.
Option Compare Text
Imports System.Runtime.InteropServices
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.ServFunctions
''' <summary>
''' ClassInterfaceType.None with ISAFObject as the default interface means COM clients see only the
''' ISAFObject members, reached through the ProgId given here; the private implementing members are
''' never called by name.
''' </summary>
<ComVisible(True), ProgId("WDocumentRow_NET.WDocumentRow"), ComDefaultInterface(GetType(ISAFObject)), ClassInterface(ClassInterfaceType.None)>
Public Class WDocumentRow
    Implements ISAFObject


    ''' <summary>
    ''' Connection assigned through the SAFConnect property. It supplies the inner data object on
    ''' the first assignment, and Execute and Attributes use its Parent.newISAFParams to build
    ''' parameter objects.
    ''' </summary>
    Private mSAFConnect As ISAFConnect


    ''' <summary>
    ''' Inner object that holds the records, the cursor and the field list. It stays Nothing until
    ''' SAFConnect is first set, and after that it is never replaced.
    ''' </summary>
    Private mData As ISAFObject

    ''' <summary>
    ''' Only stored and returned by the Parent property. It is separate from the Parent given to
    ''' mData, which is this wrapper itself.
    ''' </summary>
    Private mParent As ISAFObject
    ''' <summary>
    ''' Filled by IsValid when the inner check fails and returned by
    ''' Attributes(sofErrorDescription). A later successful check does not clear it, so it holds the
    ''' text of the most recent failure.
    ''' </summary>
    Dim mErrorDescription As String = ""

    ''' <summary>
    ''' Must run after SAFConnect, because it reads and writes mData. The Boolean from the inner
    ''' Init is returned as is, and the LastRec and FirstRec calls that follow do not change it.
    ''' </summary>
    Private Function ISAFObject_Init() As Boolean Implements ISAFObject.Init
        ' Gives the default order only when none was set through the Order property beforehand, so
        ' a caller's order is kept. With this default, rows sort by SortNo and rows with equal
        ' SortNo sort by ID.
        If mData.Order = "" Then mData.Order = "SortNo, ID"
        ISAFObject_Init = mData.Init()
        ' Moving to the last record and then to the first leaves the cursor on the first row once
        ' initialisation is done.
        mData.LastRec()
        mData.FirstRec()
    End Function

    ''' <summary>
    ''' Numbers a new row one past the SortNo of the current last record. Example: if the last row
    ''' holds SortNo 7, the new row gets 8. This gives the highest number only while the order puts
    ''' the largest SortNo last, as the default "SortNo, ID" does. A different Order or Filter can
    ''' produce a duplicate number.
    ''' </summary>
    Private Function ISAFObject_AddNew() As Boolean Implements ISAFObject.AddNew
        Dim SortNo As Integer
        With mData
            .LastRec()
            ' The number is read before AddNew because AddNew moves the cursor to the new, empty
            ' record. CInt turns Nothing into 0, so an empty value yields SortNo 1, but a DBNull
            ' or non-numeric value makes CInt throw before any row is added.
            SortNo = CInt(.Field("SortNo")) + 1
            ISAFObject_AddNew = .AddNew()
            ' Assigned after AddNew so that it lands on the new record. Setting it earlier would
            ' overwrite the SortNo of the existing last row. The AddNew result is returned even
            ' though this assignment follows it.
            .Field("SortNo") = SortNo
        End With
    End Function

    ''' <summary>
    ''' Has no As clause, so it returns Object. It hands the params to MoveRecord from ServFunctions
    ''' by reference and passes back that result unchanged.
    ''' </summary>
    Private Function MoveRow(ByRef params As ISAFParams)
        MoveRow = MoveRecord(params)
    End Function

    ''' <summary>
    ''' When no params object is passed, a new one is created, and because params is ByRef the
    ''' caller receives that object. A pID of 0 adds no ID entry. When the caller does supply
    ''' params, pID is ignored entirely.
    ''' </summary>
    Private Function ISAFObject_Execute(name As String, Optional ByRef params As ISAFParams = Nothing, Optional pID As Integer = 0) As Object Implements ISAFObject.Execute
        If params Is Nothing Then
            params = mSAFConnect.Parent.newISAFParams
            If pID <> 0 Then ParamsValue(params, "ID", "1") = pID
        End If
        ' Option Compare Text makes this match ignore case, so "moverow" or "MOVEROW" also reaches
        ' MoveRow.
        Select Case name
            Case "MoveRow"
                ISAFObject_Execute = MoveRow(params)
            Case Else
                ' Every other command name goes to the inner object together with the same params,
                ' including any ID entry added above from pID.
                ISAFObject_Execute = mData.Execute(name, params)
        End Select
    End Function

    ''' <summary>
    ''' Declares the row's schema on the inner object's field collection and then sets its query.
    ''' The order of declaration is: the ID key, SYS_FLAGS, the calculated value columns, the
    ''' integer foreign keys, and finally object-typed fields that link each key to another object
    ''' type. Clearing the collection first means a second call replaces the list instead of
    ''' duplicating it.
    ''' </summary>
    Private Sub InitFields()
        Dim FB As ISAFFields
        Dim Field As ISAFField
        ' FB is the inner object's own collection, so each Add below changes mData's structure
        ' directly.
        FB = mData.Fields
        FB.Clear()
        ' ID is the only field marked as primary key. The Attributes getter also names ID as both
        ' the clustered and the primary key, so the two places must agree.
        Field = FB.newField()
        With Field
            .Name = "ID"
            .FType = SAFDataType.sdtInteger
            .Attributes(ISAFFieldAttributeEnum.sdfPrimaryKey) = True
            .Attributes(ISAFFieldAttributeEnum.sdfEncapsulate) = True
            .IndexType = 2
        End With
        FB.Add(Field)
        ' SYS_FLAGS is encapsulated like the keys but carries neither a calculated nor a key
        ' attribute.
        Field = FB.newField()
        With Field
            .Name = "SYS_FLAGS"
            .FType = SAFDataType.sdtNumeric
            .Attributes(ISAFFieldAttributeEnum.sdfEncapsulate) = True
        End With
        FB.Add(Field)
        ' Each field from ACCOUNTAMOUNT through YEARNUM is flagged sdfCalculated. The Base and Ref
        ' variants of each amount share the same currency type.
        Field = FB.newField()
        With Field
            .Name = "ACCOUNTAMOUNT"
            .FType = SAFDataType.sdtCurrency
            .Attributes(ISAFFieldAttributeEnum.sdfCalculated) = True
        End With
        FB.Add(Field)
        Field = FB.newField()
        With Field
            .Name = "ACCOUNTAMOUNTBASE"
            .FType = SAFDataType.sdtCurrency
            .Attributes(ISAFFieldAttributeEnum.sdfCalculated) = True
        End With
        FB.Add(Field)
        Field = FB.newField()
        With Field
            .Name = "ACCOUNTAMOUNTREF"
            .FType = SAFDataType.sdtCurrency
            .Attributes(ISAFFieldAttributeEnum.sdfCalculated) = True
        End With
        FB.Add(Field)
        Field = FB.newField()
        With Field
            .Name = "AMOUNT"
            .FType = SAFDataType.sdtCurrency
            .Attributes(ISAFFieldAttributeEnum.sdfCalculated) = True
        End With
        FB.Add(Field)
        Field = FB.newField()
        With Field
            .Name = "AMOUNTBASE"
            .FType = SAFDataType.sdtCurrency
            .Attributes(ISAFFieldAttributeEnum.sdfCalculated) = True
        End With
        FB.Add(Field)
        Field = FB.newField()
        With Field
            .Name = "AMOUNTREF"
            .FType = SAFDataType.sdtCurrency
            .Attributes(ISAFFieldAttributeEnum.sdfCalculated) = True
        End With
        FB.Add(Field)
        Field = FB.newField()
        With Field
            .Name = "BEGINDATE"
            .FType = SAFDataType.sdtDateTime
            .Attributes(ISAFFieldAttributeEnum.sdfCalculated) = True
        End With
        FB.Add(Field)
        Field = FB.newField()
        With Field
            .Name = "DAYCOUNT"
            .FType = SAFDataType.sdtLong
            .Attributes(ISAFFieldAttributeEnum.sdfCalculated) = True
        End With
        FB.Add(Field)
        Field = FB.newField()
        With Field
            .Name = "DESCRIPTION"
            .FType = SAFDataType.sdtString
            .Attributes(ISAFFieldAttributeEnum.sdfCalculated) = True
        End With
        FB.Add(Field)
        Field = FB.newField()
        With Field
            .Name = "ENDDATE"
            .FType = SAFDataType.sdtDateTime
            .Attributes(ISAFFieldAttributeEnum.sdfCalculated) = True
        End With
        FB.Add(Field)
        Field = FB.newField()
        With Field
            .Name = "HOURCOUNT"
            .FType = SAFDataType.sdtLong
            .Attributes(ISAFFieldAttributeEnum.sdfCalculated) = True
        End With
        FB.Add(Field)
        Field = FB.newField()
        With Field
            .Name = "MONTHNUM"
            .FType = SAFDataType.sdtNumeric
            .Attributes(ISAFFieldAttributeEnum.sdfCalculated) = True
        End With
        FB.Add(Field)
        Field = FB.newField()
        With Field
            .Name = "NOPAYOUT"
            .FType = SAFDataType.sdtBoolean
            .Attributes(ISAFFieldAttributeEnum.sdfCalculated) = True
        End With
        FB.Add(Field)
        Field = FB.newField()
        With Field
            .Name = "QUANTITY"
            .FType = SAFDataType.sdtLong
            .Attributes(ISAFFieldAttributeEnum.sdfCalculated) = True
        End With
        FB.Add(Field)
        Field = FB.newField()
        With Field
            .Name = "SENTTS"
            .FType = SAFDataType.sdtDateTime
            .Attributes(ISAFFieldAttributeEnum.sdfCalculated) = True
        End With
        FB.Add(Field)
        Field = FB.newField()
        With Field
            ' Init's default order and AddNew's numbering both read this column, spelled "SortNo"
            ' there.
            .Name = "SORTNO"
            .FType = SAFDataType.sdtInteger
            .Attributes(ISAFFieldAttributeEnum.sdfCalculated) = True
        End With
        FB.Add(Field)
        Field = FB.newField()
        With Field
            .Name = "TAXFREEAMOUNT"
            .FType = SAFDataType.sdtCurrency
            .Attributes(ISAFFieldAttributeEnum.sdfCalculated) = True
        End With
        FB.Add(Field)
        Field = FB.newField()
        With Field
            .Name = "TAXFREEAMOUNTBASE"
            .FType = SAFDataType.sdtCurrency
            .Attributes(ISAFFieldAttributeEnum.sdfCalculated) = True
        End With
        FB.Add(Field)
        Field = FB.newField()
        With Field
            .Name = "TAXFREEAMOUNTREF"
            .FType = SAFDataType.sdtCurrency
            .Attributes(ISAFFieldAttributeEnum.sdfCalculated) = True
        End With
        FB.Add(Field)
        Field = FB.newField()
        With Field
            ' TSDREASONING and TSDREASONINGTEXT are the only fields in this list marked
            ' sdfPersistent, and both also carry sdfCalculated and a fixed size of 127.
            .Name = "TSDREASONING"
            .FType = SAFDataType.sdtCharacter
            .Size = 127
            .Attributes(ISAFFieldAttributeEnum.sdfPersistent) = True
            .Attributes(ISAFFieldAttributeEnum.sdfCalculated) = True
        End With
        FB.Add(Field)
        Field = FB.newField()
        With Field
            .Name = "TSDREASONINGTEXT"
            .FType = SAFDataType.sdtCharacter
            .Size = 127
            .Attributes(ISAFFieldAttributeEnum.sdfPersistent) = True
            .Attributes(ISAFFieldAttributeEnum.sdfCalculated) = True
        End With
        FB.Add(Field)
        Field = FB.newField()
        With Field
            .Name = "YEARNUM"
            .FType = SAFDataType.sdtNumeric
            .Attributes(ISAFFieldAttributeEnum.sdfCalculated) = True
        End With
        FB.Add(Field)
        ' Foreign keys that set IndexType to sdiNone are exactly the eleven columns that
        ' Attributes(sofClusteredQueryParams) lists as named indexes. When a key is added to or
        ' removed from one list, the other list needs the same change.
        Field = FB.newField()
        With Field
            .Name = "IDWRPAYHOLDBACK"
            .FType = SAFDataType.sdtInteger
            .Attributes(ISAFFieldAttributeEnum.sdfEncapsulate) = True
            .Attributes(ISAFFieldAttributeEnum.sdfFKey) = True
            .IndexType = IndexTypeEnum.sdiNone
        End With
        FB.Add(Field)
        Field = FB.newField()
        With Field
            .Name = "IDWRPAYACCOUNT"
            .FType = SAFDataType.sdtInteger
            .Attributes(ISAFFieldAttributeEnum.sdfEncapsulate) = True
            .Attributes(ISAFFieldAttributeEnum.sdfFKey) = True
            .IndexType = IndexTypeEnum.sdiNone
        End With
        FB.Add(Field)
        Field = FB.newField()
        With Field
            .Name = "IDWRPERSONVACATION"
            .FType = SAFDataType.sdtInteger
            .Attributes(ISAFFieldAttributeEnum.sdfEncapsulate) = True
            .Attributes(ISAFFieldAttributeEnum.sdfFKey) = True
            .IndexType = IndexTypeEnum.sdiNone
        End With
        FB.Add(Field)
        Field = FB.newField()
        With Field
            .Name = "IDWRPERSON"
            .FType = SAFDataType.sdtInteger
            .Attributes(ISAFFieldAttributeEnum.sdfEncapsulate) = True
            .Attributes(ISAFFieldAttributeEnum.sdfFKey) = True
            .IndexType = IndexTypeEnum.sdiNone
        End With
        FB.Add(Field)
        Field = FB.newField()
        With Field
            ' The GAREGISTER and GBREGISTER keys, and several keys after them, leave IndexType at
            ' whatever newField starts with, and none of them appears in the named index list.
            .Name = "IDGAREGISTER1"
            .FType = SAFDataType.sdtInteger
            .Attributes(ISAFFieldAttributeEnum.sdfEncapsulate) = True
            .Attributes(ISAFFieldAttributeEnum.sdfFKey) = True
        End With
        FB.Add(Field)
        Field = FB.newField()
        With Field
            .Name = "IDGAREGISTER2"
            .FType = SAFDataType.sdtInteger
            .Attributes(ISAFFieldAttributeEnum.sdfEncapsulate) = True
            .Attributes(ISAFFieldAttributeEnum.sdfFKey) = True
        End With
        FB.Add(Field)
        Field = FB.newField()
        With Field
            .Name = "IDGAREGISTER3"
            .FType = SAFDataType.sdtInteger
            .Attributes(ISAFFieldAttributeEnum.sdfEncapsulate) = True
            .Attributes(ISAFFieldAttributeEnum.sdfFKey) = True
        End With
        FB.Add(Field)
        Field = FB.newField()
        With Field
            .Name = "IDGAREGISTER4"
            .FType = SAFDataType.sdtInteger
            .Attributes(ISAFFieldAttributeEnum.sdfEncapsulate) = True
            .Attributes(ISAFFieldAttributeEnum.sdfFKey) = True
        End With
        FB.Add(Field)
        Field = FB.newField()
        With Field
            .Name = "IDGAREGISTER5"
            .FType = SAFDataType.sdtInteger
            .Attributes(ISAFFieldAttributeEnum.sdfEncapsulate) = True
            .Attributes(ISAFFieldAttributeEnum.sdfFKey) = True
        End With
        FB.Add(Field)
        Field = FB.newField()
        With Field
            .Name = "IDGBREGISTER1"
            .FType = SAFDataType.sdtInteger
            .Attributes(ISAFFieldAttributeEnum.sdfEncapsulate) = True
            .Attributes(ISAFFieldAttributeEnum.sdfFKey) = True
        End With
        FB.Add(Field)
        Field = FB.newField()
        With Field
            .Name = "IDGBREGISTER2"
            .FType = SAFDataType.sdtInteger
            .Attributes(ISAFFieldAttributeEnum.sdfEncapsulate) = True
            .Attributes(ISAFFieldAttributeEnum.sdfFKey) = True
        End With
        FB.Add(Field)
        Field = FB.newField()
        With Field
            .Name = "IDGBREGISTER3"
            .FType = SAFDataType.sdtInteger
            .Attributes(ISAFFieldAttributeEnum.sdfEncapsulate) = True
            .Attributes(ISAFFieldAttributeEnum.sdfFKey) = True
        End With
        FB.Add(Field)
        Field = FB.newField()
        With Field
            .Name = "IDGBREGISTER4"
            .FType = SAFDataType.sdtInteger
            .Attributes(ISAFFieldAttributeEnum.sdfEncapsulate) = True
            .Attributes(ISAFFieldAttributeEnum.sdfFKey) = True
        End With
        FB.Add(Field)
        Field = FB.newField()
        With Field
            .Name = "IDGBREGISTER5"
            .FType = SAFDataType.sdtInteger
            .Attributes(ISAFFieldAttributeEnum.sdfEncapsulate) = True
            .Attributes(ISAFFieldAttributeEnum.sdfFKey) = True
        End With
        FB.Add(Field)
        Field = FB.newField()
        With Field
            ' Unlike the other keys, this value is matched against the linked object's IDREF
            ' rather than its ID; see the WDOCUMENT field below.
            .Name = "IDWDOCUMENT"
            .FType = SAFDataType.sdtInteger
            .Attributes(ISAFFieldAttributeEnum.sdfEncapsulate) = True
            .Attributes(ISAFFieldAttributeEnum.sdfFKey) = True
            .IndexType = IndexTypeEnum.sdiNone
        End With
        FB.Add(Field)
        Field = FB.newField()
        With Field
            .Name = "IDINTERIMACCOUNT"
            .FType = SAFDataType.sdtInteger
            .Attributes(ISAFFieldAttributeEnum.sdfEncapsulate) = True
            .Attributes(ISAFFieldAttributeEnum.sdfFKey) = True
            .IndexType = IndexTypeEnum.sdiNone
        End With
        FB.Add(Field)
        Field = FB.newField()
        With Field
            .Name = "IDEXPENSEACCOUNT"
            .FType = SAFDataType.sdtInteger
            .Attributes(ISAFFieldAttributeEnum.sdfEncapsulate) = True
            .Attributes(ISAFFieldAttributeEnum.sdfFKey) = True
            .IndexType = IndexTypeEnum.sdiNone
        End With
        FB.Add(Field)
        Field = FB.newField()
        With Field
            .Name = "IDBRACCOUNT"
            .FType = SAFDataType.sdtInteger
            .Attributes(ISAFFieldAttributeEnum.sdfEncapsulate) = True
            .Attributes(ISAFFieldAttributeEnum.sdfFKey) = True
            .IndexType = IndexTypeEnum.sdiNone
        End With
        FB.Add(Field)
        Field = FB.newField()
        With Field
            .Name = "IDWRINCOME"
            .FType = SAFDataType.sdtInteger
            .Attributes(ISAFFieldAttributeEnum.sdfEncapsulate) = True
            .Attributes(ISAFFieldAttributeEnum.sdfFKey) = True
        End With
        FB.Add(Field)
        Field = FB.newField()
        With Field
            .Name = "IDVDVOUCHERROW"
            .FType = SAFDataType.sdtInteger
            .Attributes(ISAFFieldAttributeEnum.sdfEncapsulate) = True
            .Attributes(ISAFFieldAttributeEnum.sdfFKey) = True
            .IndexType = IndexTypeEnum.sdiNone
        End With
        FB.Add(Field)
        Field = FB.newField()
        With Field
            .Name = "IDWRFORMULA"
            .FType = SAFDataType.sdtInteger
            .Attributes(ISAFFieldAttributeEnum.sdfEncapsulate) = True
            .Attributes(ISAFFieldAttributeEnum.sdfFKey) = True
        End With
        FB.Add(Field)
        Field = FB.newField()
        With Field
            .Name = "IDWORKER"
            .FType = SAFDataType.sdtInteger
            .Attributes(ISAFFieldAttributeEnum.sdfEncapsulate) = True
            .Attributes(ISAFFieldAttributeEnum.sdfFKey) = True
        End With
        FB.Add(Field)
        Field = FB.newField()
        With Field
            .Name = "IDGRCOMPANY"
            .FType = SAFDataType.sdtInteger
            .Attributes(ISAFFieldAttributeEnum.sdfEncapsulate) = True
            .Attributes(ISAFFieldAttributeEnum.sdfFKey) = True
            .IndexType = IndexTypeEnum.sdiNone
        End With
        FB.Add(Field)
        Field = FB.newField()
        With Field
            .Name = "IDGRDEPARTMENT"
            .FType = SAFDataType.sdtInteger
            .Attributes(ISAFFieldAttributeEnum.sdfEncapsulate) = True
            .Attributes(ISAFFieldAttributeEnum.sdfFKey) = True
        End With
        FB.Add(Field)
        Field = FB.newField()
        With Field
            .Name = "IDGRPROJECT"
            .FType = SAFDataType.sdtInteger
            .Attributes(ISAFFieldAttributeEnum.sdfEncapsulate) = True
            .Attributes(ISAFFieldAttributeEnum.sdfFKey) = True
        End With
        FB.Add(Field)
        Field = FB.newField()
        With Field
            .Name = "IDDRSTORE"
            .FType = SAFDataType.sdtInteger
            .Attributes(ISAFFieldAttributeEnum.sdfEncapsulate) = True
            .Attributes(ISAFFieldAttributeEnum.sdfFKey) = True
        End With
        FB.Add(Field)
        Field = FB.newField()
        With Field
            .Name = "IDGRARTICLE"
            .FType = SAFDataType.sdtInteger
            .Attributes(ISAFFieldAttributeEnum.sdfEncapsulate) = True
            .Attributes(ISAFFieldAttributeEnum.sdfFKey) = True
            .IndexType = IndexTypeEnum.sdiNone
        End With
        FB.Add(Field)
        Field = FB.newField()
        With Field
            .Name = "IDWRPERSONDISABILITY"
            .FType = SAFDataType.sdtInteger
            .Attributes(ISAFFieldAttributeEnum.sdfEncapsulate) = True
            .Attributes(ISAFFieldAttributeEnum.sdfFKey) = True
        End With
        FB.Add(Field)
        Field = FB.newField()
        With Field
            .Name = "IDWROECD"
            .FType = SAFDataType.sdtInteger
            .Attributes(ISAFFieldAttributeEnum.sdfEncapsulate) = True
            .Attributes(ISAFFieldAttributeEnum.sdfFKey) = True
        End With
        FB.Add(Field)
        Field = FB.newField()
        With Field
            ' Object-typed field that exposes the linked WRPAYHOLDBACK object. LinkProperty pairs
            ' the target's ID with this row's IDWRPAYHOLDBACK column for the "ID=<?>" query, and
            ' sdlOptional marks the link as optional. The Field setter reaches such a linked
            ' object when a dotted name is used.
            .Name = "WRPAYHOLDBACK"
            .FType = SAFDataType.sdtObject
            .LinkObject = "WRPAYHOLDBACK"
            .LinkAttributes = LinkAttributeEnum.sdlOptional
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDWRPAYHOLDBACK"
            End With
        End With
        FB.Add(Field)
        Field = FB.newField()
        With Field
            .Name = "WRPAYACCOUNT"
            .FType = SAFDataType.sdtObject
            .LinkObject = "WRPAYACCOUNT"
            .LinkAttributes = LinkAttributeEnum.sdlOptional
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDWRPAYACCOUNT"
            End With
        End With
        FB.Add(Field)
        Field = FB.newField()
        With Field
            .Name = "WRPERSONVACATION"
            .FType = SAFDataType.sdtObject
            .LinkObject = "WRPERSONVACATION"
            .LinkAttributes = LinkAttributeEnum.sdlOptional
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDWRPERSONVACATION"
            End With
        End With
        FB.Add(Field)
        Field = FB.newField()
        With Field
            .Name = "WRPERSON"
            .FType = SAFDataType.sdtObject
            .LinkObject = "WRPERSON"
            .LinkAttributes = LinkAttributeEnum.sdlOptional
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDWRPERSON"
            End With
        End With
        FB.Add(Field)
        Field = FB.newField()
        With Field
            .Name = "GAREGISTER1"
            .FType = SAFDataType.sdtObject
            .LinkObject = "GAREGISTER1"
            .LinkAttributes = LinkAttributeEnum.sdlOptional
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGAREGISTER1"
            End With
        End With
        FB.Add(Field)
        Field = FB.newField()
        With Field
            .Name = "GAREGISTER2"
            .FType = SAFDataType.sdtObject
            .LinkObject = "GAREGISTER2"
            .LinkAttributes = LinkAttributeEnum.sdlOptional
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGAREGISTER2"
            End With
        End With
        FB.Add(Field)
        Field = FB.newField()
        With Field
            .Name = "GAREGISTER3"
            .FType = SAFDataType.sdtObject
            .LinkObject = "GAREGISTER3"
            .LinkAttributes = LinkAttributeEnum.sdlOptional
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGAREGISTER3"
            End With
        End With
        FB.Add(Field)
        Field = FB.newField()
        With Field
            .Name = "GAREGISTER4"
            .FType = SAFDataType.sdtObject
            .LinkObject = "GAREGISTER4"
            .LinkAttributes = LinkAttributeEnum.sdlOptional
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGAREGISTER4"
            End With
        End With
        FB.Add(Field)
        Field = FB.newField()
        With Field
            .Name = "GAREGISTER5"
            .FType = SAFDataType.sdtObject
            .LinkObject = "GAREGISTER5"
            .LinkAttributes = LinkAttributeEnum.sdlOptional
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGAREGISTER5"
            End With
        End With
        FB.Add(Field)
        Field = FB.newField()
        With Field
            .Name = "GBREGISTER1"
            .FType = SAFDataType.sdtObject
            .LinkObject = "GBREGISTER1"
            .LinkAttributes = LinkAttributeEnum.sdlOptional
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGBREGISTER1"
            End With
        End With
        FB.Add(Field)
        Field = FB.newField()
        With Field
            .Name = "GBREGISTER2"
            .FType = SAFDataType.sdtObject
            .LinkObject = "GBREGISTER2"
            .LinkAttributes = LinkAttributeEnum.sdlOptional
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGBREGISTER2"
            End With
        End With
        FB.Add(Field)
        Field = FB.newField()
        With Field
            .Name = "GBREGISTER3"
            .FType = SAFDataType.sdtObject
            .LinkObject = "GBREGISTER3"
            .LinkAttributes = LinkAttributeEnum.sdlOptional
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGBREGISTER3"
            End With
        End With
        FB.Add(Field)
        Field = FB.newField()
        With Field
            .Name = "GBREGISTER4"
            .FType = SAFDataType.sdtObject
            .LinkObject = "GBREGISTER4"
            .LinkAttributes = LinkAttributeEnum.sdlOptional
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGBREGISTER4"
            End With
        End With
        FB.Add(Field)
        Field = FB.newField()
        With Field
            .Name = "GBREGISTER5"
            .FType = SAFDataType.sdtObject
            .LinkObject = "GBREGISTER5"
            .LinkAttributes = LinkAttributeEnum.sdlOptional
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGBREGISTER5"
            End With
        End With
        FB.Add(Field)
        Field = FB.newField()
        With Field
            ' WDOCUMENT is the only link whose query and LinkProperty use IDREF instead of ID.
            .Name = "WDOCUMENT"
            .FType = SAFDataType.sdtObject
            .LinkObject = "WDOCUMENT"
            .LinkAttributes = LinkAttributeEnum.sdlOptional
            .LinkQuery = "IDREF=<?>"
            With .LinkProperty
                .Name = "IDREF"
                .Value = "IDWDOCUMENT"
            End With
        End With
        FB.Add(Field)
        Field = FB.newField()
        With Field
            ' INTERIMACCOUNT, EXPENSEACCOUNT and BRACCOUNT all link to the same BRACCOUNT object
            ' type, each through its own key column.
            .Name = "INTERIMACCOUNT"
            .FType = SAFDataType.sdtObject
            .LinkObject = "BRACCOUNT"
            .LinkAttributes = LinkAttributeEnum.sdlOptional
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDINTERIMACCOUNT"
            End With
        End With
        FB.Add(Field)
        Field = FB.newField()
        With Field
            .Name = "EXPENSEACCOUNT"
            .FType = SAFDataType.sdtObject
            .LinkObject = "BRACCOUNT"
            .LinkAttributes = LinkAttributeEnum.sdlOptional
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDEXPENSEACCOUNT"
            End With
        End With
        FB.Add(Field)
        Field = FB.newField()
        With Field
            .Name = "BRACCOUNT"
            .FType = SAFDataType.sdtObject
            .LinkObject = "BRACCOUNT"
            .LinkAttributes = LinkAttributeEnum.sdlOptional
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDBRACCOUNT"
            End With
        End With
        FB.Add(Field)
        Field = FB.newField()
        With Field
            .Name = "WRINCOME"
            .FType = SAFDataType.sdtObject
            .LinkObject = "WRINCOME"
            .LinkAttributes = LinkAttributeEnum.sdlOptional
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDWRINCOME"
            End With
        End With
        FB.Add(Field)
        Field = FB.newField()
        With Field
            .Name = "VDVOUCHERROW"
            .FType = SAFDataType.sdtObject
            .LinkObject = "VDVOUCHERROW"
            .LinkAttributes = LinkAttributeEnum.sdlOptional
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDVDVOUCHERROW"
            End With
        End With
        FB.Add(Field)
        Field = FB.newField()
        With Field
            .Name = "WRFORMULA"
            .FType = SAFDataType.sdtObject
            .LinkObject = "WRFORMULA"
            .LinkAttributes = LinkAttributeEnum.sdlOptional
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDWRFORMULA"
            End With
        End With
        FB.Add(Field)
        Field = FB.newField()
        With Field
            ' The field name WORKER differs from its target type EREMPLOYEE. Lookups use the field
            ' name, and LinkObject names the type.
            .Name = "WORKER"
            .FType = SAFDataType.sdtObject
            .LinkObject = "EREMPLOYEE"
            .LinkAttributes = LinkAttributeEnum.sdlOptional
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDWORKER"
            End With
        End With
        FB.Add(Field)
        Field = FB.newField()
        With Field
            .Name = "GRCOMPANY"
            .FType = SAFDataType.sdtObject
            .LinkObject = "GRCOMPANY"
            .LinkAttributes = LinkAttributeEnum.sdlOptional
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGRCOMPANY"
            End With
        End With
        FB.Add(Field)
        Field = FB.newField()
        With Field
            .Name = "GRDEPARTMENT"
            .FType = SAFDataType.sdtObject
            .LinkObject = "GRDEPARTMENT"
            .LinkAttributes = LinkAttributeEnum.sdlOptional
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGRDEPARTMENT"
            End With
        End With
        FB.Add(Field)
        Field = FB.newField()
        With Field
            .Name = "GRPROJECT"
            .FType = SAFDataType.sdtObject
            .LinkObject = "GRPROJECT"
            .LinkAttributes = LinkAttributeEnum.sdlOptional
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGRPROJECT"
            End With
        End With
        FB.Add(Field)
        Field = FB.newField()
        With Field
            .Name = "DRSTORE"
            .FType = SAFDataType.sdtObject
            .LinkObject = "DRSTORE"
            .LinkAttributes = LinkAttributeEnum.sdlOptional
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDDRSTORE"
            End With
        End With
        FB.Add(Field)
        Field = FB.newField()
        With Field
            .Name = "GRARTICLE"
            .FType = SAFDataType.sdtObject
            .LinkObject = "GRARTICLE"
            .LinkAttributes = LinkAttributeEnum.sdlOptional
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGRARTICLE"
            End With
        End With
        FB.Add(Field)
        Field = FB.newField()
        With Field
            .Name = "WRPERSONDISABILITY"
            .FType = SAFDataType.sdtObject
            .LinkObject = "WRPERSONDISABILITY"
            .LinkAttributes = LinkAttributeEnum.sdlOptional
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDWRPERSONDISABILITY"
            End With
        End With
        FB.Add(Field)
        Field = FB.newField()
        With Field
            .Name = "WROECD"
            .FType = SAFDataType.sdtObject
            .LinkObject = "WROECD"
            .LinkAttributes = LinkAttributeEnum.sdlOptional
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDWROECD"
            End With
        End With
        FB.Add(Field)
        ' Set after the fields, which leaves the base query in place for Init and Requery. A later
        ' assignment to the Query property replaces it.
        mData.Query = "SELECT * FROM WDOCUMENTROW"
    End Sub

    Private ReadOnly Property ISAFObject_SAFType As String Implements ISAFObject.SAFType
        Get
            ' Fixed type name reported for this object, whatever data it holds.
            ISAFObject_SAFType = "WDocumentRow"
        End Get
    End Property

    Private Function ISAFObject_Update() As Boolean Implements ISAFObject.Update
        ' Update, CancelUpdate and Delete return the inner object's results. Delete does not
        ' consult the sofDeletable attribute that the Attributes getter reports as False.
        ISAFObject_Update = mData.Update
    End Function
    Private Function ISAFObject_CancelUpdate() As Boolean Implements ISAFObject.CancelUpdate
        ISAFObject_CancelUpdate = mData.CancelUpdate
    End Function
    Private Function ISAFObject_Delete() As Boolean Implements ISAFObject.Delete
        ISAFObject_Delete = mData.Delete
    End Function
    Private Function ISAFObject_Move(ByVal off As Integer, Optional ByVal start As Object = Nothing) As Boolean Implements ISAFObject.Move
        ' The navigation members from Move through NextRec forward to the inner cursor and return
        ' its success flag unchanged.
        ISAFObject_Move = mData.Move(off, start)
    End Function
    Private Function ISAFObject_FirstRec() As Boolean Implements ISAFObject.FirstRec
        ISAFObject_FirstRec = mData.FirstRec()
    End Function
    Private Function ISAFObject_LastRec() As Boolean Implements ISAFObject.LastRec
        ISAFObject_LastRec = mData.LastRec()
    End Function
    Private Function ISAFObject_PrevRec() As Boolean Implements ISAFObject.PrevRec
        ISAFObject_PrevRec = mData.PrevRec()
    End Function
    Private Function ISAFObject_NextRec() As Boolean Implements ISAFObject.NextRec
        ISAFObject_NextRec = mData.NextRec()
    End Function
    Private ReadOnly Property ISAFObject_Count As Integer Implements ISAFObject.Count
        Get
            ' Counts what the inner object holds under its current query and filter.
            ISAFObject_Count = mData.Count
        End Get
    End Property
    Private Function ISAFObject_Requery(Optional ByVal memberQuery As Boolean = True, Optional ByVal deep As Boolean = False, Optional ByVal localQuery As Boolean = False) As Boolean Implements ISAFObject.Requery
        ' The flags are passed through with their defaults, so a plain Requery() runs with
        ' memberQuery True, deep False and localQuery False.
        ISAFObject_Requery = mData.Requery(memberQuery, deep, localQuery)
    End Function
    Private Function ISAFObject_Find(ByVal vFind As String, Optional ByVal direction As SAFFindDirectionEnum = 0) As Boolean Implements ISAFObject.Find
        ISAFObject_Find = mData.Find(vFind, direction)
    End Function
    Private Function ISAFObject_ChangeStructure(ByVal newFields As ISAFFields) As Boolean Implements ISAFObject.ChangeStructure
        ' Replaces the structure that InitFields built with the given collection.
        ISAFObject_ChangeStructure = mData.ChangeStructure(newFields)
    End Function
    Private ReadOnly Property ISAFObject_LinkProperty() As ISAFProperty Implements ISAFObject.LinkProperty
        Get
            ISAFObject_LinkProperty = mData.LinkProperty
        End Get
    End Property
    Private Function ISAFObject_GetRows(Optional ByVal rows As Integer = -1, Optional ByVal start As Object = Nothing, Optional ByVal fields As Object = Nothing, Optional ByVal includeBookmarks As Boolean = True) As Object Implements ISAFObject.GetRows
        ' The defaults are forwarded as they are, so rows = -1 and start = Nothing are interpreted
        ' by the inner object.
        ISAFObject_GetRows = mData.GetRows(rows, start, fields, includeBookmarks)
    End Function
    Private ReadOnly Property ISAFObject_Fields As ISAFFields Implements ISAFObject.Fields
        Get
            ' Returns the inner collection itself, so a caller that edits it changes the live
            ' schema of this object.
            ISAFObject_Fields = mData.Fields
        End Get
    End Property
    Private Sub ISAFObject_letField(ByVal pIndex As String, ByVal pValue As Object) Implements ISAFObject.let_Field
        ' Routes through the Field setter so that both assignment forms share the same object,
        ' dotted and value dispatch.
        ISAFObject_Field(pIndex) = pValue
    End Sub
    Private Property ISAFObject_Field(ByVal pIndex As String) As Object Implements ISAFObject.Field
        Get
            ISAFObject_Field = mData.Field(pIndex)
        End Get
        Set(ByVal pValue As Object)
            ' Objects go through the property assignment, while values go through let_Field.
            ' Strings are reference types in .NET, so they are excluded here to be handled as
            ' values.
            If IsReference(pValue) AndAlso Not TypeOf pValue Is String Then
                mData.Field(pIndex) = pValue
            ElseIf InStr(1, pIndex, ".") > 0 Then
                ' A name with a dot addresses a field of a linked object. The inner object is
                ' switched to sofByReference first, and this setter never switches it back.
                mData.let_Attributes(ISAFObjectAttributeEnum.sofByReference, True)
                ' kPoint is the position of the first dot. For "WRPERSON.ID" InStr returns 9,
                ' Left(pIndex, 8) gives "WRPERSON" and Mid(pIndex, 10) gives "ID". Any further
                ' dots stay in the remainder and are resolved by the linked object's own Field.
                Dim kPoint As Integer = InStr(1, pIndex, ".")
                ' The part before the dot must name an object-typed field. If that optional link
                ' is empty, tmp is Nothing and the assignment on the next line throws
                ' NullReferenceException.
                Dim tmp As ISAFObject = mData.Field(Left(pIndex, kPoint - 1))
                tmp.Field(Mid(pIndex, kPoint + 1)) = pValue
            Else
                ' Plain values, strings included, are written through let_Field on the inner
                ' object.
                mData.let_Field(pIndex, pValue)
            End If
        End Set
    End Property
    ''' <summary>
    ''' Init reads this property, so an order set before Init overrides the "SortNo, ID" default.
    ''' AddNew's numbering assumes that SortNo remains the leading key.
    ''' </summary>
    Private Property ISAFObject_Order As String Implements ISAFObject.Order
        Get
            ISAFObject_Order = mData.Order
        End Get
        Set(ByVal oValue As String)
            mData.Order = oValue
        End Set
    End Property
    Private Property ISAFObject_Filter As String Implements ISAFObject.Filter
        Get
            ISAFObject_Filter = mData.Filter
        End Get
        Set(ByVal oValue As String)
            ' Forwarded unchanged. A filter also limits which row LastRec reaches in AddNew.
            mData.Filter = oValue
        End Set
    End Property
    Private Property ISAFObject_Query As String Implements ISAFObject.Query
        Get
            ISAFObject_Query = mData.Query
        End Get
        Set(ByVal oValue As String)
            ' Setting this replaces the "SELECT * FROM WDOCUMENTROW" query that InitFields
            ' assigned.
            mData.Query = oValue
        End Set
    End Property
    Private ReadOnly Property ISAFObject_BOF As Boolean Implements ISAFObject.BOF
        Get
            ISAFObject_BOF = mData.BOF
        End Get
    End Property
    ''' <summary>
    ''' BOF and EOF report the inner cursor position.
    ''' </summary>
    Private ReadOnly Property ISAFObject_EOF As Boolean Implements ISAFObject.EOF
        Get
            ISAFObject_EOF = mData.EOF
        End Get
    End Property
    ''' <summary>
    ''' Returns False only when the inner check fails, and in that case it first saves the inner
    ''' error text. Whenever the inner check passes, the result is True, whether or not the cursor
    ''' is at EOF.
    ''' </summary>
    Private ReadOnly Property ISAFObject_IsValid As Boolean Implements ISAFObject.IsValid
        Get
            Dim tmp As Boolean
            tmp = mData.IsValid
            If Not tmp Then
                ' Copied into mErrorDescription because the Attributes getter answers
                ' sofErrorDescription from that field instead of from mData.
                mErrorDescription = mData.Attributes(ISAFObjectAttributeEnum.sofErrorDescription)
                Return False
            End If
            If mData.EOF Then Return True
            ISAFObject_IsValid = tmp
        End Get
    End Property
    Private Property ISAFObject_Bookmark As Object Implements ISAFObject.Bookmark
        Get
            ISAFObject_Bookmark = mData.Bookmark
        End Get
        Set(ByVal value As Object)
            ' Bookmark values are passed both ways without change, so only values that came from
            ' this object's Bookmark are meaningful here.
            mData.Bookmark = value
        End Set
    End Property
    Private Sub ISAFObject_letAttributes(ByVal pIndex As ISAFObjectAttributeEnum, ByVal pValue As Object) Implements ISAFObject.let_Attributes
        ' Routes through the Attributes setter so that both assignment forms share the same object
        ' and value split.
        ISAFObject_Attributes(pIndex) = pValue
    End Sub
    ''' <summary>
    ''' Six attribute keys are answered here, and every other key is passed to the inner object.
    ''' Because the getter checks these keys before delegating, values written to them through the
    ''' setter are not seen when read back through this class.
    ''' </summary>
    Private Property ISAFObject_Attributes(ByVal index As ISAFObjectAttributeEnum) As Object Implements ISAFObject.Attributes
        Get
            Select Case index
                ' Builds a new params object on each read, naming ID as both the clustered and the
                ' primary key, plus one single-field index for each of the eleven foreign keys
                ' marked sdiNone in InitFields. Every index name follows the pattern
                ' I_WDocumentRow_ followed by the column name.
                Case ISAFObjectAttributeEnum.sofClusteredQueryParams
                    Dim params As ISAFParams
                    params = mSAFConnect.Parent.newISAFParams
                    ParamsValue(params, "Clustered") = "ID"
                    ParamsValue(params, "Primary") = "ID"
                    ParamsValue(params, "I_WDocumentRow_IDWRPAYHOLDBACK", "Field_1") = "IDWRPAYHOLDBACK"
                    ParamsValue(params, "I_WDocumentRow_IDWRPAYACCOUNT", "Field_1") = "IDWRPAYACCOUNT"
                    ParamsValue(params, "I_WDocumentRow_IDWRPERSONVACATION", "Field_1") = "IDWRPERSONVACATION"
                    ParamsValue(params, "I_WDocumentRow_IDWRPERSON", "Field_1") = "IDWRPERSON"
                    ParamsValue(params, "I_WDocumentRow_IDWDOCUMENT", "Field_1") = "IDWDOCUMENT"
                    ParamsValue(params, "I_WDocumentRow_IDINTERIMACCOUNT", "Field_1") = "IDINTERIMACCOUNT"
                    ParamsValue(params, "I_WDocumentRow_IDEXPENSEACCOUNT", "Field_1") = "IDEXPENSEACCOUNT"
                    ParamsValue(params, "I_WDocumentRow_IDBRACCOUNT", "Field_1") = "IDBRACCOUNT"
                    ParamsValue(params, "I_WDocumentRow_IDVDVOUCHERROW", "Field_1") = "IDVDVOUCHERROW"
                    ParamsValue(params, "I_WDocumentRow_IDGRCOMPANY", "Field_1") = "IDGRCOMPANY"
                    ParamsValue(params, "I_WDocumentRow_IDGRARTICLE", "Field_1") = "IDGRARTICLE"
                    ISAFObject_Attributes = params
                Case ISAFObjectAttributeEnum.sofChildrenInfo
                    ' One row with three columns: the child type WPReportRow, the child column
                    ' IDWDOCUMENTROW that refers back to this row, and a third value of False.
                    Dim Info(0, 2)
                    Info(0, 0) = "WPReportRow"
                    Info(0, 1) = "IDWDOCUMENTROW"
                    Info(0, 2) = False
                    ISAFObject_Attributes = Info
                Case ISAFObjectAttributeEnum.sofErrorDescription
                    ' Holds the text from the last failed IsValid, or an empty string if
                    ' validation has never failed.
                    ISAFObject_Attributes = mErrorDescription
                Case ISAFObjectAttributeEnum.sofClonable
                    ' The clonable and deletable flags are fixed at False and do not depend on the
                    ' current record.
                    ISAFObject_Attributes = False
                Case ISAFObjectAttributeEnum.sofDeletable
                    ISAFObject_Attributes = False
                Case ISAFObjectAttributeEnum.sofCacheId
                    ' A fixed number for this type, not computed from any data.
                    ISAFObject_Attributes = 3121
                Case Else
                    ' Each remaining attribute, including sofByReference set by the Field setter,
                    ' is read from the inner object.
                    ISAFObject_Attributes = mData.Attributes(index)
            End Select
        End Get
        Set(ByVal pValue As Object)
            ' Uses the same split as the Field setter: objects go through property assignment,
            ' while values and strings go through let_Attributes.
            If IsReference(pValue) AndAlso Not TypeOf pValue Is String Then
                mData.Attributes(index) = pValue
            Else
                mData.let_Attributes(index, pValue)
            End If
        End Set
    End Property
    Private Property ISAFObject_Tag As Object Implements ISAFObject.Tag
        Get
            ISAFObject_Tag = mData.Tag
        End Get
        Set(ByVal pValue As Object)
            ' Tag is stored on the inner object, not in this wrapper.
            mData.Tag = pValue
        End Set
    End Property
    ''' <summary>
    ''' Only the first assignment builds the inner object. Later assignments replace mSAFConnect,
    ''' which Execute and Attributes use for new params, but mData keeps the connection it received
    ''' first.
    ''' </summary>
    Private Property ISAFObject_SAFConnect As ISAFConnect Implements ISAFObject.SAFConnect
        Get
            ISAFObject_SAFConnect = mSAFConnect
        End Get
        Set(ByVal pValue As ISAFConnect)
            mSAFConnect = pValue
            If mData Is Nothing Then
                ' GetISAFObjectImpl supplies the generic implementation that this class wraps and
                ' configures.
                mData = mSAFConnect.GetISAFObjectImpl
                ' Parent and SAFConnect are given to the inner object before InitFields adds any
                ' fields to it.
                mData.Parent = Me
                mData.SAFConnect = mSAFConnect
                ' InitFields runs only here, because it writes to mData.Fields and mData.Query,
                ' which exist only after the lines above.
                InitFields()
            End If

        End Set
    End Property
    Private Property ISAFObject_Parent As ISAFObject Implements ISAFObject.Parent
        Get
            ISAFObject_Parent = Me.mParent
        End Get
        Set(value As ISAFObject)
            ' Only stored and returned by the getter. Nothing else in this class reads mParent.
            mParent = value
        End Set
    End Property
End Class
