' Implements a COM-visible document object that wraps a generic inner data object supplied by the
' connection, adding its own field schema, index description and one action. Setting SAFConnect
' creates that inner object, points its Parent back at this wrapper and builds the fields. Every
' other member goes through the inner object or the connection, so SAFConnect has to be assigned
' first. Execute sends "MakeReport" to MakeReport. MakeReport reloads the saved record by ID and
' builds one person filter from it. Then, for the pay account table and after it the pay holdback
' table, it ends or deletes old rows and inserts new ones with parameterised SQL, while most other
' members simply forward.
Option Compare Text
Option Strict Off
Option Explicit On

Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.ServFunctions.SAFServFunctions
Imports System.Runtime.InteropServices

''' <summary>
''' With ClassInterfaceType.None and ISAFObject as the default interface, COM clients reach this
''' class through ISAFObject under the ProgId. Its interface members are Private, so .NET callers
''' also need an ISAFObject reference, except for the Public MakeReport.
''' </summary>
<ClassInterface(ClassInterfaceType.None)> _
<ComVisible(True)> _
<ProgId("WPPersonRows_NET.WPPersonRows")> _
<ComDefaultInterface(GetType(ISAFObject))> _
Public Class WPPersonRows : Implements ISAFObject

    ''' <summary>
    ''' Connection given through the SAFConnect setter. MakeReport uses it for InitObject,
    ''' newISAFParams and every ExecuteSQL call, and Execute and Attributes use it to create new
    ''' params.
    ''' </summary>
    Private mSAFConnect As ISAFConnect
    ''' <summary>
    ''' Inner object created once in the SAFConnect setter. Nearly every ISAFObject member forwards
    ''' to it, so it is Nothing, and those members fail, until SAFConnect has been set.
    ''' </summary>
    Private mData As ISAFObject
    ''' <summary>
    ''' Only stored and returned by the Parent property. It is separate from mData.Parent, which the
    ''' SAFConnect setter points at this wrapper.
    ''' </summary>
    Private mParent As ISAFObject
    '**Error description
    Private mErrorDescription As String = ""

	''' <summary>
	''' Applies the record to its persons (WRPERSONIDS and the category filters, all persons when
	''' both are empty). ACTION A (or empty) adds a WRPersonAccount row for WRPAYACCOUNT and a
	''' WRPersonHoldback row for WRPAYHOLDBACK to each person, from BEGINDATE to ENDDATE. C ends the
	''' persons' rows of APAYACCOUNT and APAYHOLDBACK that are valid on DOCDATE the day before
	''' BEGINDATE and then adds as A does. D deletes those rows. With PERSONTARIFF an added account
	''' row takes the amount of the person's APAYACCOUNT row valid on DOCDATE, the row C has just
	''' ended included; the cost accounts and registers are written only with ADDREGISTERS.
	''' </summary>
	Public Function MakeReport(ByRef pParams As SAFParamsTypeLib.ISAFParams)
        ' Works on a separate object loaded by the ID held in pParams, not on this instance's
        ' current row. CLng throws if that ID is not numeric.
        Dim lRec As ISAFObject = mSAFConnect.Parent.InitObject("WPPersonRows", "", "ID=" & CLng(ParamsValue(pParams, "ID", "1")))
        ' Without a matching record, it returns False before any SQL runs, and ReturnID stays
        ' unset.
        If lRec.EOF Then Return False
        ' "WHERE 1=1" lets each optional filter below start with AND, whichever of them apply. The
        ' text starts with " FROM", so the same filter follows both the "SELECT P.ID" subquery of
        ' old rows and the insert's select list.
        Dim lPersons As String = " FROM WRPerson P WHERE 1=1"
        ' Everything except digits and commas is removed before the list is pasted into IN (...),
        ' so "12, 15" becomes "12,15".
        If Trim(lRec.Field("WRPERSONIDS")) <> "" Then lPersons = lPersons & " AND P.ID IN (" & System.Text.RegularExpressions.Regex.Replace(lRec.Field("WRPERSONIDS"), "[^0-9,]", "") & ")"
        ' A person is kept when its employee has a relation row to any of the listed categories.
        ' The list goes through the same digit-and-comma cleaning as the person IDs.
        If Trim(lRec.Field("EREMPLOYEECATIDS")) <> "" Then lPersons = lPersons & " AND EXISTS (SELECT * FROM EREmployeeCatRel X WHERE X.IDEREmployee=P.IDEREmployee AND X.IDEREmployeeCat IN (" & System.Text.RegularExpressions.Regex.Replace(lRec.Field("EREMPLOYEECATIDS"), "[^0-9,]", "") & "))"
        ' The category text is not pasted into the SQL. It travels as @p3, the trimmed
        ' EREMPLOYEECTGR placed fourth in lArgs, and is matched against EREmployeeCat.Category.
        If Trim(lRec.Field("EREMPLOYEECTGR")) <> "" Then lPersons = lPersons & " AND EXISTS (SELECT * FROM EREmployeeCatRel X INNER JOIN EREmployeeCat Y ON Y.ID=X.IDEREmployeeCat WHERE X.IDEREmployee=P.IDEREmployee AND Y.Category=@p3)"
        ' @p0 DOCDATE, @p1 the day before BEGINDATE, @p2 the row named in APAYACCOUNT or APAYHOLDBACK, @p3 EREMPLOYEECTGR.
        Dim lValid As String = " AND X.BeginDate<=@p0 AND (X.EndDate<=cast('1899-12-30T00:00:00' as datetime) OR X.EndDate>=@p0)"
        ' Trimmed and upper-cased, so " c" acts as C. Any value other than C or D, empty included,
        ' only inserts.
        Dim lAction As String = UCase(Trim(lRec.Field("ACTION")))
        ' Each table is handled completely before the next: first end or delete its old rows, then
        ' insert. For C, the account rows are therefore already ended when the account insert
        ' reads them through lTariff.
        For Each lTable As String In New String() {"WRPersonAccount", "WRPersonHoldback"}
            ' lKind builds the names for each pass. For WRPersonHoldback, "IDA" & lKind gives
            ' IDAPAYHOLDBACK, "IDWR" & lKind gives IDWRPAYHOLDBACK, and lOwn filters on
            ' X.IDWRPAYHOLDBACK. Option Compare Text makes the table comparison case-insensitive.
            Dim lKind As String = If(lTable = "WRPersonAccount", "PAYACCOUNT", "PAYHOLDBACK")
            ' Selects the table's rows for the item in @p2, which is the IDA value, that are
            ' current on DOCDATE.
            Dim lOwn As String = "FROM " & lTable & " X WHERE X.IDWR" & lKind & "=@p2" & lValid
            ' Narrows the old rows to the persons chosen by lPersons, so C and D touch only the
            ' persons who also get new rows.
            Dim lOld As String = lOwn & " AND X.IDWRPerson IN (SELECT P.ID" & lPersons & ")"
            ' These five values go with every statement of the pass, so @p0 to @p4 mean the same
            ' thing in each SQL text. Only @p2 changes between passes, from IDAPAYACCOUNT to
            ' IDAPAYHOLDBACK. A BEGINDATE on the first of a month gives @p1 the last day of the
            ' month before.
            Dim lArgs As Object() = {lRec.Field("DOCDATE"), DateAdd(DateInterval.Day, -1, CDate(lRec.Field("BEGINDATE"))), lRec.Field("IDA" & lKind), Trim(lRec.Field("EREMPLOYEECTGR")), lRec.Field("AMOUNT")}
            ' Always reads WRPersonAccount, and is correlated to the outer insert through P.ID.
            ' For C it also accepts EndDate=@p1: the UPDATE below has just set that end date, and
            ' @p1 can fall before DOCDATE, so without it the just-ended row would no longer count
            ' as current.
            Dim lTariff As String = "FROM WRPersonAccount X WHERE X.IDWRPayAccount=@p2 AND X.IDWRPerson=P.ID AND X.BeginDate<=@p0 AND (X.EndDate<=cast('1899-12-30T00:00:00' as datetime) OR X.EndDate>=@p0" & If(lAction = "C", " OR X.EndDate=@p1", "") & ")"
            ' TOP 1 ordered by BeginDate DESC takes the latest-starting matching row, and IFNULL
            ' falls back to AMOUNT when the person has none. For example, a person with a current
            ' APAYACCOUNT row of 1500 gets 1500, and a person without one gets AMOUNT. Holdback
            ' rows, and account rows without PERSONTARIFF, always get AMOUNT.
            Dim lAmount As String = If(lKind = "PAYACCOUNT" AndAlso CBool(lRec.Field("PERSONTARIFF")), "IFNULL((SELECT TOP 1 X.Amount " & lTariff & " ORDER BY X.BeginDate DESC),@p4)", "@p4")
            ' D removes only the current rows of the APAY item for the chosen persons. With no
            ' APAY item, nothing is deleted from this table. D never inserts, because of the check
            ' below.
            If lAction = "D" And CLng(lRec.Field("IDA" & lKind)) <> 0 Then mSAFConnect.ExecuteSQL("DELETE FROM " & lTable & " WHERE ID IN (SELECT X.ID " & lOld & ")", , lArgs)
            ' Ending old rows on the day before BEGINDATE lets them close just before the new rows
            ' start. Running this before the insert also means that, when the APAY and WRPAY
            ' fields name the same item, the rows inserted next are not ended as well.
            If lAction = "C" And CLng(lRec.Field("IDA" & lKind)) <> 0 Then mSAFConnect.ExecuteSQL("UPDATE " & lTable & " SET EndDate=@p1 WHERE ID IN (SELECT X.ID " & lOld & ")", , lArgs)
            ' No insert without a target item. Under C, a record with only an APAY item set just
            ' ends rows.
            If lAction <> "D" And CLng(lRec.Field("IDWR" & lKind)) <> 0 Then
                Dim lColumns As New List(Of String)(New String() {"IDWR" & lKind, "BEGINDATE", "ENDDATE", "IDWRFORMULA"})
                ' Holdback rows receive only the four shared columns. The formula, quantity and
                ' income columns go to account rows only.
                If lKind = "PAYACCOUNT" Then lColumns.AddRange(New String() {"QUANTITY", "TARIFFTYPE", "IDDAYFORMULA", "IDHOURFORMULA", "IDWROECD", "IDWRINCOME"})
                ' Adds 17 cost and register names, plus IDBRACCOUNT for account rows. Split on a
                ' single space, so the names must stay separated by exactly one space.
                If CBool(lRec.Field("ADDREGISTERS")) Then lColumns.AddRange(("IDEXPENSEACCOUNT IDGRCOMPANY IDGRARTICLE IDGRPROJECT IDGRDEPARTMENT IDDRSTORE IDWORKER IDGAREGISTER1 IDGAREGISTER2 IDGAREGISTER3 IDGAREGISTER4 IDGAREGISTER5 IDGBREGISTER1 IDGBREGISTER2 IDGBREGISTER3 IDGBREGISTER4 IDGBREGISTER5" & If(lKind = "PAYACCOUNT", " IDBRACCOUNT", "")).Split(" "c))
                ' Seeded with the five lArgs values, so the column parameters start at @p5 and the
                ' @p0 to @p4 references in lPersons and lAmount still line up.
                Dim lValues As New List(Of Object)(lArgs)
                Dim lParamList As String = ""
                For Each lColumn As String In lColumns
                    ' The name is taken from the count before Add, so @pN is item N of lValues.
                    ' For an account row without registers, IDWRPAYACCOUNT gets @p5, BEGINDATE
                    ' @p6, and so on to IDWRINCOME at @p14, 15 values in all.
                    lParamList = lParamList & ", @p" & lValues.Count
                    ' An ID column holding 0 is written as NULL rather than 0. Dates, quantity and
                    ' tariff type are passed unchanged. The check relies on the upper-case "ID"
                    ' prefix, because StartsWith compares case-sensitively.
                    lValues.Add(If(lColumn.StartsWith("ID") AndAlso CLng(lRec.Field(lColumn)) = 0, DBNull.Value, lRec.Field(lColumn)))
                Next
                ' INSERT ... SELECT adds one row per person passing lPersons, and Amount is worked
                ' out per person. Unlike the old-row subquery, no DOCDATE validity check applies
                ' here.
                mSAFConnect.ExecuteSQL("INSERT INTO " & lTable & " (IDWRPerson, Amount, " & String.Join(", ", lColumns) & ")" & vbCrLf & _
                    "SELECT P.ID, " & lAmount & lParamList & lPersons, , lValues.ToArray())
            End If
        Next
        ' Reached only after both tables are processed. It reports the processed record's ID back
        ' through the same params.
        ParamsValue(pParams, "ReturnID") = lRec.Field("ID")
        ' True even when no person matched and every statement touched zero rows.
        Return True
	End Function

	'execute
    Private Function Execute(ByVal name As String, Optional ByRef params As ISAFParams = Nothing, Optional ByVal pID As Integer = 0) As Object Implements ISAFObject.Execute
        ' A fresh params object is made only when none is passed. When the caller supplies params,
        ' pID is ignored.
        If params Is Nothing Then
            params = mSAFConnect.Parent.newISAFParams
            ' Under Option Strict Off the Integer is used as a condition, so only a nonzero pID is
            ' stored as ID. With zero, MakeReport gets whatever ParamsValue yields for a missing
            ' ID.
            If pID Then ParamsValue(params, "ID", "1") = pID
        End If
        ' Option Compare Text makes this match case-insensitive, so "makereport" also runs
        ' MakeReport.
        Select Case name
            Case "MakeReport"
                Execute = MakeReport(params)
            Case Else
                ' All other names go to the inner object with the same params.
                Execute = mData.Execute(name, params)
        End Select
    End Function

    'Fields initialization
    Private Sub InitFields()
        ' Runs once, from the SAFConnect setter, after mData exists. Each field is made with
        ' newField, configured in the With block and then added, and the order of Add calls is the
        ' order of the fields.
        Dim fieldsData As ISAFFields
        Dim fieldData As ISAFField
        Dim linkObjectProperty As ISAFProperty

        fieldsData = mData.Fields
        ' Clearing first keeps the schema from holding two copies of a field if the inner object
        ' already had fields.
        fieldsData.Clear()
        fieldData = fieldsData.newField
        With fieldData
            ' ID is protected and has a no-duplicates index. Attributes(saSortOrder) also reports
            ' it as the clustered and primary index, and MakeReport loads records by it.
            .Name = "ID"
            .FType = dtInteger
            .Attributes(saProtected) = True
            .Attributes(saKey) = True
            .IndexType = INDEX_NODUPLICATES
        End With
        fieldsData.Add(fieldData)
        fieldData = fieldsData.newField
        With fieldData
            .Name = "SYS_FLAGS"
            .FType = dtLong
            .Attributes(saKey) = True
        End With
        fieldsData.Add(fieldData)
        fieldData = fieldsData.newField
        With fieldData
            ' One character. MakeReport compares it, trimmed and upper-cased, with C and D, and
            ' treats any other value as an add.
            .Name = "ACTION"
            .FType = dtString
            .Size = 1
            .Attributes(saAction) = True
        End With
        fieldsData.Add(fieldData)
        fieldData = fieldsData.newField
        With fieldData
            ' Read with CBool in MakeReport; it decides whether the cost-account and register
            ' columns are copied.
            .Name = "ADDREGISTERS"
            .FType = dtBoolean
            .Attributes(saAction) = True
        End With
        fieldsData.Add(fieldData)
        fieldData = fieldsData.newField
        With fieldData
            ' Sent as @p4: the amount of each new row, or the fallback under PERSONTARIFF.
            .Name = "AMOUNT"
            .FType = dtCurrency
            .Attributes(saAction) = True
        End With
        fieldsData.Add(fieldData)
        fieldData = fieldsData.newField
        With fieldData
            ' Written into new rows as their start. One day earlier, as @p1, it is also the end
            ' date given to old rows under C.
            .Name = "BEGINDATE"
            .FType = dtDate
            .Attributes(saAction) = True
        End With
        fieldsData.Add(fieldData)
        fieldData = fieldsData.newField
        With fieldData
            ' Sent as @p0: the day on which old rows must be current to be ended, deleted or used
            ' as the tariff source.
            .Name = "DOCDATE"
            .FType = dtDate
            .Attributes(saAction) = True
        End With
        fieldsData.Add(fieldData)
        fieldData = fieldsData.newField
        With fieldData
            ' Only written into new rows. Old rows are ended from BEGINDATE.
            .Name = "ENDDATE"
            .FType = dtDate
            .Attributes(saAction) = True
        End With
        fieldsData.Add(fieldData)
        fieldData = fieldsData.newField
        With fieldData
            ' A collection, but MakeReport reads it as text and keeps only digits and commas
            ' before using it in an IN list.
            .Name = "EREMPLOYEECATIDS"
            .FType = dtCollection
            .Attributes(saAction) = True
        End With
        fieldsData.Add(fieldData)
        fieldData = fieldsData.newField
        With fieldData
            ' Compared as a parameter against EREmployeeCat.Category. The trimmed value decides
            ' whether that filter is added.
            .Name = "EREMPLOYEECTGR"
            .FType = dtString
            .Size = 127
            .Attributes(saNoEdit) = True
            .Attributes(saAction) = True
        End With
        fieldsData.Add(fieldData)
        fieldData = fieldsData.newField
        With fieldData
            ' Read with CBool, and only on the account pass.
            .Name = "PERSONTARIFF"
            .FType = dtBoolean
            .Attributes(saAction) = True
        End With
        fieldsData.Add(fieldData)
        fieldData = fieldsData.newField
        With fieldData
            ' Copied into account rows only.
            .Name = "QUANTITY"
            .FType = dtDouble
            .Attributes(saAction) = True
        End With
        fieldsData.Add(fieldData)
        fieldData = fieldsData.newField
        With fieldData
            .Name = "TARIFFTYPE"
            .FType = dtString
            .Size = 1
            .Attributes(saAction) = True
        End With
        fieldsData.Add(fieldData)
        fieldData = fieldsData.newField
        With fieldData
            ' When it is empty after trimming, MakeReport adds no person-ID filter.
            .Name = "WRPERSONIDS"
            .FType = dtCollection
            .Attributes(saAction) = True
        End With
        fieldsData.Add(fieldData)
        fieldData = fieldsData.newField
        With fieldData
            ' Each register ID pairs with a link field of the same name without the ID prefix,
            ' further down. MakeReport copies the registers only with ADDREGISTERS and writes a 0
            ' as NULL.
            .Name = "IDGAREGISTER1"
            .FType = dtInteger
            .Attributes(saKey) = True
            .Attributes(saInvisible) = True
        End With
        fieldsData.Add(fieldData)
        fieldData = fieldsData.newField
        With fieldData
            .Name = "IDGAREGISTER2"
            .FType = dtInteger
            .Attributes(saKey) = True
            .Attributes(saInvisible) = True
        End With
        fieldsData.Add(fieldData)
        fieldData = fieldsData.newField
        With fieldData
            .Name = "IDGAREGISTER3"
            .FType = dtInteger
            .Attributes(saKey) = True
            .Attributes(saInvisible) = True
        End With
        fieldsData.Add(fieldData)
        fieldData = fieldsData.newField
        With fieldData
            .Name = "IDGAREGISTER4"
            .FType = dtInteger
            .Attributes(saKey) = True
            .Attributes(saInvisible) = True
        End With
        fieldsData.Add(fieldData)
        fieldData = fieldsData.newField
        With fieldData
            .Name = "IDGAREGISTER5"
            .FType = dtInteger
            .Attributes(saKey) = True
            .Attributes(saInvisible) = True
        End With
        fieldsData.Add(fieldData)
        fieldData = fieldsData.newField
        With fieldData
            .Name = "IDGBREGISTER1"
            .FType = dtInteger
            .Attributes(saKey) = True
            .Attributes(saInvisible) = True
        End With
        fieldsData.Add(fieldData)
        fieldData = fieldsData.newField
        With fieldData
            .Name = "IDGBREGISTER2"
            .FType = dtInteger
            .Attributes(saKey) = True
            .Attributes(saInvisible) = True
        End With
        fieldsData.Add(fieldData)
        fieldData = fieldsData.newField
        With fieldData
            .Name = "IDGBREGISTER3"
            .FType = dtInteger
            .Attributes(saKey) = True
            .Attributes(saInvisible) = True
        End With
        fieldsData.Add(fieldData)
        fieldData = fieldsData.newField
        With fieldData
            .Name = "IDGBREGISTER4"
            .FType = dtInteger
            .Attributes(saKey) = True
            .Attributes(saInvisible) = True
        End With
        fieldsData.Add(fieldData)
        fieldData = fieldsData.newField
        With fieldData
            .Name = "IDGBREGISTER5"
            .FType = dtInteger
            .Attributes(saKey) = True
            .Attributes(saInvisible) = True
        End With
        fieldsData.Add(fieldData)
        fieldData = fieldsData.newField
        With fieldData
            ' IDWROECD and IDWRINCOME go into account rows only.
            .Name = "IDWROECD"
            .FType = dtInteger
            .Attributes(saKey) = True
            .Attributes(saInvisible) = True
        End With
        fieldsData.Add(fieldData)
        fieldData = fieldsData.newField
        With fieldData
            .Name = "IDWRINCOME"
            .FType = dtInteger
            .Attributes(saKey) = True
            .Attributes(saInvisible) = True
        End With
        fieldsData.Add(fieldData)
        fieldData = fieldsData.newField
        With fieldData
            ' The item whose current rows C ends and D deletes in WRPersonHoldback. It allows
            ' duplicates, so many records may name the same item.
            .Name = "IDAPAYHOLDBACK"
            .FType = dtInteger
            .Attributes(saKey) = True
            .Attributes(saInvisible) = True
            .IndexType = INDEX_DUPLICATES
        End With
        fieldsData.Add(fieldData)
        fieldData = fieldsData.newField
        With fieldData
            ' The item added to each person's holdback rows. When it is 0, no holdback rows are
            ' inserted.
            .Name = "IDWRPAYHOLDBACK"
            .FType = dtInteger
            .Attributes(saKey) = True
            .Attributes(saInvisible) = True
            .IndexType = INDEX_DUPLICATES
        End With
        fieldsData.Add(fieldData)
        fieldData = fieldsData.newField
        With fieldData
            ' Selects the account rows that C ends and D deletes. Under PERSONTARIFF, the person's
            ' row of this item also supplies the new amount.
            .Name = "IDAPAYACCOUNT"
            .FType = dtInteger
            .Attributes(saKey) = True
            .Attributes(saInvisible) = True
            .IndexType = INDEX_DUPLICATES
        End With
        fieldsData.Add(fieldData)
        fieldData = fieldsData.newField
        With fieldData
            ' The item added to each person's account rows. When it is 0, no account rows are
            ' inserted.
            .Name = "IDWRPAYACCOUNT"
            .FType = dtInteger
            .Attributes(saKey) = True
            .Attributes(saInvisible) = True
            .IndexType = INDEX_DUPLICATES
        End With
        fieldsData.Add(fieldData)
        fieldData = fieldsData.newField
        With fieldData
            .Name = "IDGRARTICLE"
            .FType = dtInteger
            .Attributes(saKey) = True
            .Attributes(saInvisible) = True
            .IndexType = INDEX_DUPLICATES
        End With
        fieldsData.Add(fieldData)
        fieldData = fieldsData.newField
        With fieldData
            .Name = "IDDRSTORE"
            .FType = dtInteger
            .Attributes(saKey) = True
            .Attributes(saInvisible) = True
        End With
        fieldsData.Add(fieldData)
        fieldData = fieldsData.newField
        With fieldData
            .Name = "IDGRDEPARTMENT"
            .FType = dtInteger
            .Attributes(saKey) = True
            .Attributes(saInvisible) = True
            .IndexType = INDEX_DUPLICATES
        End With
        fieldsData.Add(fieldData)
        fieldData = fieldsData.newField
        With fieldData
            .Name = "IDGRPROJECT"
            .FType = dtInteger
            .Attributes(saKey) = True
            .Attributes(saInvisible) = True
            .IndexType = INDEX_DUPLICATES
        End With
        fieldsData.Add(fieldData)
        fieldData = fieldsData.newField
        With fieldData
            .Name = "IDBRACCOUNT"
            .FType = dtInteger
            .Attributes(saKey) = True
            .Attributes(saInvisible) = True
            .IndexType = INDEX_DUPLICATES
        End With
        fieldsData.Add(fieldData)
        fieldData = fieldsData.newField
        With fieldData
            .Name = "IDSAFUSER"
            .FType = dtInteger
            .Attributes(saKey) = True
            .Attributes(saInvisible) = True
        End With
        fieldsData.Add(fieldData)
        fieldData = fieldsData.newField
        With fieldData
            ' Links to BRACCOUNT through INTERIMACCOUNT; MakeReport does not copy it into person
            ' rows.
            .Name = "IDINTERIMACCOUNT"
            .FType = dtInteger
            .Attributes(saKey) = True
            .Attributes(saInvisible) = True
            .IndexType = INDEX_DUPLICATES
        End With
        fieldsData.Add(fieldData)
        fieldData = fieldsData.newField
        With fieldData
            ' Copied into both tables only with ADDREGISTERS.
            .Name = "IDEXPENSEACCOUNT"
            .FType = dtInteger
            .Attributes(saKey) = True
            .Attributes(saInvisible) = True
            .IndexType = INDEX_DUPLICATES
        End With
        fieldsData.Add(fieldData)
        fieldData = fieldsData.newField
        With fieldData
            .Name = "IDGRCOMPANY"
            .FType = dtInteger
            .Attributes(saKey) = True
            .Attributes(saInvisible) = True
            .IndexType = INDEX_DUPLICATES
        End With
        fieldsData.Add(fieldData)
        fieldData = fieldsData.newField
        With fieldData
            ' Its link field WORKER points at EREMPLOYEE.
            .Name = "IDWORKER"
            .FType = dtInteger
            .Attributes(saKey) = True
            .Attributes(saInvisible) = True
        End With
        fieldsData.Add(fieldData)
        fieldData = fieldsData.newField
        With fieldData
            ' IDHOURFORMULA, IDDAYFORMULA and IDWRFORMULA all link to WRFORMULA. Only IDWRFORMULA
            ' goes into both tables; the other two go into account rows.
            .Name = "IDHOURFORMULA"
            .FType = dtInteger
            .Attributes(saKey) = True
            .Attributes(saInvisible) = True
        End With
        fieldsData.Add(fieldData)
        fieldData = fieldsData.newField
        With fieldData
            .Name = "IDDAYFORMULA"
            .FType = dtInteger
            .Attributes(saKey) = True
            .Attributes(saInvisible) = True
        End With
        fieldsData.Add(fieldData)
        fieldData = fieldsData.newField
        With fieldData
            .Name = "IDWRFORMULA"
            .FType = dtInteger
            .Attributes(saKey) = True
            .Attributes(saInvisible) = True
        End With
        fieldsData.Add(fieldData)
        fieldData = fieldsData.newField
        With fieldData
            .Name = "IDSAFShortCut"
            .FType = dtInteger
            .Attributes(saKey) = True
            .Attributes(saInvisible) = True
            .IndexType = INDEX_DUPLICATES
        End With
        fieldsData.Add(fieldData)
        fieldData = fieldsData.newField
        With fieldData
            .Name = "IDSAFForms"
            .FType = dtInteger
            .Attributes(saKey) = True
            .Attributes(saInvisible) = True
            .IndexType = INDEX_DUPLICATES
        End With
        fieldsData.Add(fieldData)
        fieldData = fieldsData.newField
        With fieldData
            ' A ten-character text action field.
            .Name = "CurrencyMode"
            .FType = dtString
            .Size = 10
            .Attributes(saAction) = True
        End With
        fieldsData.Add(fieldData)
        fieldData = fieldsData.newField
        With fieldData
            ' Each link field names the object type in LinkObject and pairs that object's ID,
            ' through LinkProperty, with the local field named in Value, here IDGAREGISTER1. The
            ' same pattern repeats for every link below.
            .Name = "GAREGISTER1"
            .FType = dtLink
            .LinkObject = "GAREGISTER1"
            .LinkAttributes = &H4000
            .LinkQuery = "ID=<?>"
            linkObjectProperty = .LinkProperty
            linkObjectProperty.Name = "ID"
            linkObjectProperty.Value = "IDGAREGISTER1"
        End With
        fieldsData.Add(fieldData)
        fieldData = fieldsData.newField
        With fieldData
            .Name = "GAREGISTER2"
            .FType = dtLink
            .LinkObject = "GAREGISTER2"
            .LinkAttributes = &H4000
            .LinkQuery = "ID=<?>"
            linkObjectProperty = .LinkProperty
            linkObjectProperty.Name = "ID"
            linkObjectProperty.Value = "IDGAREGISTER2"
        End With
        fieldsData.Add(fieldData)
        fieldData = fieldsData.newField
        With fieldData
            .Name = "GAREGISTER3"
            .FType = dtLink
            .LinkObject = "GAREGISTER3"
            .LinkAttributes = &H4000
            .LinkQuery = "ID=<?>"
            linkObjectProperty = .LinkProperty
            linkObjectProperty.Name = "ID"
            linkObjectProperty.Value = "IDGAREGISTER3"
        End With
        fieldsData.Add(fieldData)
        fieldData = fieldsData.newField
        With fieldData
            .Name = "GAREGISTER4"
            .FType = dtLink
            .LinkObject = "GAREGISTER4"
            .LinkAttributes = &H4000
            .LinkQuery = "ID=<?>"
            linkObjectProperty = .LinkProperty
            linkObjectProperty.Name = "ID"
            linkObjectProperty.Value = "IDGAREGISTER4"
        End With
        fieldsData.Add(fieldData)
        fieldData = fieldsData.newField
        With fieldData
            .Name = "GAREGISTER5"
            .FType = dtLink
            .LinkObject = "GAREGISTER5"
            .LinkAttributes = &H4000
            .LinkQuery = "ID=<?>"
            linkObjectProperty = .LinkProperty
            linkObjectProperty.Name = "ID"
            linkObjectProperty.Value = "IDGAREGISTER5"
        End With
        fieldsData.Add(fieldData)
        fieldData = fieldsData.newField
        With fieldData
            .Name = "GBREGISTER1"
            .FType = dtLink
            .LinkObject = "GBREGISTER1"
            .LinkAttributes = &H4000
            .LinkQuery = "ID=<?>"
            linkObjectProperty = .LinkProperty
            linkObjectProperty.Name = "ID"
            linkObjectProperty.Value = "IDGBREGISTER1"
        End With
        fieldsData.Add(fieldData)
        fieldData = fieldsData.newField
        With fieldData
            .Name = "GBREGISTER2"
            .FType = dtLink
            .LinkObject = "GBREGISTER2"
            .LinkAttributes = &H4000
            .LinkQuery = "ID=<?>"
            linkObjectProperty = .LinkProperty
            linkObjectProperty.Name = "ID"
            linkObjectProperty.Value = "IDGBREGISTER2"
        End With
        fieldsData.Add(fieldData)
        fieldData = fieldsData.newField
        With fieldData
            .Name = "GBREGISTER3"
            .FType = dtLink
            .LinkObject = "GBREGISTER3"
            .LinkAttributes = &H4000
            .LinkQuery = "ID=<?>"
            linkObjectProperty = .LinkProperty
            linkObjectProperty.Name = "ID"
            linkObjectProperty.Value = "IDGBREGISTER3"
        End With
        fieldsData.Add(fieldData)
        fieldData = fieldsData.newField
        With fieldData
            .Name = "GBREGISTER4"
            .FType = dtLink
            .LinkObject = "GBREGISTER4"
            .LinkAttributes = &H4000
            .LinkQuery = "ID=<?>"
            linkObjectProperty = .LinkProperty
            linkObjectProperty.Name = "ID"
            linkObjectProperty.Value = "IDGBREGISTER4"
        End With
        fieldsData.Add(fieldData)
        fieldData = fieldsData.newField
        With fieldData
            .Name = "GBREGISTER5"
            .FType = dtLink
            .LinkObject = "GBREGISTER5"
            .LinkAttributes = &H4000
            .LinkQuery = "ID=<?>"
            linkObjectProperty = .LinkProperty
            linkObjectProperty.Name = "ID"
            linkObjectProperty.Value = "IDGBREGISTER5"
        End With
        fieldsData.Add(fieldData)
        fieldData = fieldsData.newField
        With fieldData
            .Name = "WROECD"
            .FType = dtLink
            .LinkObject = "WROECD"
            .LinkAttributes = &H4000
            .LinkQuery = "ID=<?>"
            linkObjectProperty = .LinkProperty
            linkObjectProperty.Name = "ID"
            linkObjectProperty.Value = "IDWROECD"
        End With
        fieldsData.Add(fieldData)
        fieldData = fieldsData.newField
        With fieldData
            .Name = "WRINCOME"
            .FType = dtLink
            .LinkObject = "WRINCOME"
            .LinkAttributes = &H4000
            .LinkQuery = "ID=<?>"
            linkObjectProperty = .LinkProperty
            linkObjectProperty.Name = "ID"
            linkObjectProperty.Value = "IDWRINCOME"
        End With
        fieldsData.Add(fieldData)
        fieldData = fieldsData.newField
        With fieldData
            ' APAYHOLDBACK and WRPAYHOLDBACK both point at WRPAYHOLDBACK and differ only in the ID
            ' field they follow.
            .Name = "APAYHOLDBACK"
            .FType = dtLink
            .LinkObject = "WRPAYHOLDBACK"
            .LinkAttributes = &H4000
            .LinkQuery = "ID=<?>"
            linkObjectProperty = .LinkProperty
            linkObjectProperty.Name = "ID"
            linkObjectProperty.Value = "IDAPAYHOLDBACK"
        End With
        fieldsData.Add(fieldData)
        fieldData = fieldsData.newField
        With fieldData
            .Name = "WRPAYHOLDBACK"
            .FType = dtLink
            .LinkObject = "WRPAYHOLDBACK"
            .LinkAttributes = &H4000
            .LinkQuery = "ID=<?>"
            linkObjectProperty = .LinkProperty
            linkObjectProperty.Name = "ID"
            linkObjectProperty.Value = "IDWRPAYHOLDBACK"
        End With
        fieldsData.Add(fieldData)
        fieldData = fieldsData.newField
        With fieldData
            ' APAYACCOUNT and WRPAYACCOUNT both point at WRPAYACCOUNT, for the item ended or
            ' deleted and the item added.
            .Name = "APAYACCOUNT"
            .FType = dtLink
            .LinkObject = "WRPAYACCOUNT"
            .LinkAttributes = &H4000
            .LinkQuery = "ID=<?>"
            linkObjectProperty = .LinkProperty
            linkObjectProperty.Name = "ID"
            linkObjectProperty.Value = "IDAPAYACCOUNT"
        End With
        fieldsData.Add(fieldData)
        fieldData = fieldsData.newField
        With fieldData
            .Name = "WRPAYACCOUNT"
            .FType = dtLink
            .LinkObject = "WRPAYACCOUNT"
            .LinkAttributes = &H4000
            .LinkQuery = "ID=<?>"
            linkObjectProperty = .LinkProperty
            linkObjectProperty.Name = "ID"
            linkObjectProperty.Value = "IDWRPAYACCOUNT"
        End With
        fieldsData.Add(fieldData)
        fieldData = fieldsData.newField
        With fieldData
            .Name = "GRARTICLE"
            .FType = dtLink
            .LinkObject = "GRARTICLE"
            .LinkAttributes = &H4000
            .LinkQuery = "ID=<?>"
            linkObjectProperty = .LinkProperty
            linkObjectProperty.Name = "ID"
            linkObjectProperty.Value = "IDGRARTICLE"
        End With
        fieldsData.Add(fieldData)
        fieldData = fieldsData.newField
        With fieldData
            .Name = "DRSTORE"
            .FType = dtLink
            .LinkObject = "DRSTORE"
            .LinkAttributes = &H4000
            .LinkQuery = "ID=<?>"
            linkObjectProperty = .LinkProperty
            linkObjectProperty.Name = "ID"
            linkObjectProperty.Value = "IDDRSTORE"
        End With
        fieldsData.Add(fieldData)
        fieldData = fieldsData.newField
        With fieldData
            .Name = "GRDEPARTMENT"
            .FType = dtLink
            .LinkObject = "GRDEPARTMENT"
            .LinkAttributes = &H4000
            .LinkQuery = "ID=<?>"
            linkObjectProperty = .LinkProperty
            linkObjectProperty.Name = "ID"
            linkObjectProperty.Value = "IDGRDEPARTMENT"
        End With
        fieldsData.Add(fieldData)
        fieldData = fieldsData.newField
        With fieldData
            .Name = "GRPROJECT"
            .FType = dtLink
            .LinkObject = "GRPROJECT"
            .LinkAttributes = &H4000
            .LinkQuery = "ID=<?>"
            linkObjectProperty = .LinkProperty
            linkObjectProperty.Name = "ID"
            linkObjectProperty.Value = "IDGRPROJECT"
        End With
        fieldsData.Add(fieldData)
        fieldData = fieldsData.newField
        With fieldData
            ' BRACCOUNT, INTERIMACCOUNT and EXPENSEACCOUNT all point at the BRACCOUNT object
            ' through different ID fields.
            .Name = "BRACCOUNT"
            .FType = dtLink
            .LinkObject = "BRACCOUNT"
            .LinkAttributes = &H4000
            .LinkQuery = "ID=<?>"
            linkObjectProperty = .LinkProperty
            linkObjectProperty.Name = "ID"
            linkObjectProperty.Value = "IDBRACCOUNT"
        End With
        fieldsData.Add(fieldData)
        fieldData = fieldsData.newField
        With fieldData
            .Name = "SAFUSER"
            .FType = dtLink
            .LinkObject = "SAFUSER"
            .LinkAttributes = &H4000
            .LinkQuery = "ID=<?>"
            linkObjectProperty = .LinkProperty
            linkObjectProperty.Name = "ID"
            linkObjectProperty.Value = "IDSAFUSER"
        End With
        fieldsData.Add(fieldData)
        fieldData = fieldsData.newField
        With fieldData
            .Name = "INTERIMACCOUNT"
            .FType = dtLink
            .LinkObject = "BRACCOUNT"
            .LinkAttributes = &H4000
            .LinkQuery = "ID=<?>"
            linkObjectProperty = .LinkProperty
            linkObjectProperty.Name = "ID"
            linkObjectProperty.Value = "IDINTERIMACCOUNT"
        End With
        fieldsData.Add(fieldData)
        fieldData = fieldsData.newField
        With fieldData
            .Name = "EXPENSEACCOUNT"
            .FType = dtLink
            .LinkObject = "BRACCOUNT"
            .LinkAttributes = &H4000
            .LinkQuery = "ID=<?>"
            linkObjectProperty = .LinkProperty
            linkObjectProperty.Name = "ID"
            linkObjectProperty.Value = "IDEXPENSEACCOUNT"
        End With
        fieldsData.Add(fieldData)
        fieldData = fieldsData.newField
        With fieldData
            .Name = "GRCOMPANY"
            .FType = dtLink
            .LinkObject = "GRCOMPANY"
            .LinkAttributes = &H4000
            .LinkQuery = "ID=<?>"
            linkObjectProperty = .LinkProperty
            linkObjectProperty.Name = "ID"
            linkObjectProperty.Value = "IDGRCOMPANY"
        End With
        fieldsData.Add(fieldData)
        fieldData = fieldsData.newField
        With fieldData
            ' WORKER points at EREMPLOYEE through IDWORKER.
            .Name = "WORKER"
            .FType = dtLink
            .LinkObject = "EREMPLOYEE"
            .LinkAttributes = &H4000
            .LinkQuery = "ID=<?>"
            linkObjectProperty = .LinkProperty
            linkObjectProperty.Name = "ID"
            linkObjectProperty.Value = "IDWORKER"
        End With
        fieldsData.Add(fieldData)
        fieldData = fieldsData.newField
        With fieldData
            .Name = "HOURFORMULA"
            .FType = dtLink
            .LinkObject = "WRFORMULA"
            .LinkAttributes = &H4000
            .LinkQuery = "ID=<?>"
            linkObjectProperty = .LinkProperty
            linkObjectProperty.Name = "ID"
            linkObjectProperty.Value = "IDHOURFORMULA"
        End With
        fieldsData.Add(fieldData)
        fieldData = fieldsData.newField
        With fieldData
            .Name = "DAYFORMULA"
            .FType = dtLink
            .LinkObject = "WRFORMULA"
            .LinkAttributes = &H4000
            .LinkQuery = "ID=<?>"
            linkObjectProperty = .LinkProperty
            linkObjectProperty.Name = "ID"
            linkObjectProperty.Value = "IDDAYFORMULA"
        End With
        fieldsData.Add(fieldData)
        fieldData = fieldsData.newField
        With fieldData
            .Name = "WRFORMULA"
            .FType = dtLink
            .LinkObject = "WRFORMULA"
            .LinkAttributes = &H4000
            .LinkQuery = "ID=<?>"
            linkObjectProperty = .LinkProperty
            linkObjectProperty.Name = "ID"
            linkObjectProperty.Value = "IDWRFORMULA"
        End With
        fieldsData.Add(fieldData)
        ' Base query of the inner object, set after the schema has been built.
        mData.Query = "SELECT * FROM WPPERSONROWS"
    End Sub

    'SAFType
    Private ReadOnly Property SAFType() As String Implements ISAFObject.SAFType
        Get
            ' The same name MakeReport passes to InitObject.
            SAFType = "WPPersonRows"
        End Get
    End Property

    'Init
    Private Function Init() As Boolean Implements ISAFObject.Init
        Init = mData.Init
    End Function

    'AddNew
    Private Function AddNew() As Boolean Implements ISAFObject.AddNew
        AddNew = mData.AddNew
    End Function

    'Update
    Private Function Update() As Boolean Implements ISAFObject.Update
        ' CheckIDFields runs on the inner object before every write made through this wrapper.
        ' AddNew, Delete and the other members forward without it.
        CheckIDFields(mData)
        Update = mData.Update
    End Function

    'CancelUpdate
    Private Function CancelUpdate() As Boolean Implements ISAFObject.CancelUpdate
        CancelUpdate = mData.CancelUpdate
    End Function

    'Delete
    Private Function Delete() As Boolean Implements ISAFObject.Delete
        Delete = mData.Delete
    End Function

    'Move
    Private Function Move(ByVal off As Integer, Optional ByVal start As Object = Nothing) As Boolean Implements ISAFObject.Move
        Move = mData.Move(off, start)
    End Function

    'FirstRec
    Private Function FirstRec() As Boolean Implements ISAFObject.FirstRec
        FirstRec = mData.FirstRec
    End Function

    'LastRec
    Private Function LastRec() As Boolean Implements ISAFObject.LastRec
        LastRec = mData.LastRec
    End Function

    'PrevRec
    Private Function PrevRec() As Boolean Implements ISAFObject.PrevRec
        PrevRec = mData.PrevRec
    End Function

    'NextRec
    Private Function NextRec() As Boolean Implements ISAFObject.NextRec
        NextRec = mData.NextRec
    End Function

    'Count
    Private ReadOnly Property Count() As Integer Implements ISAFObject.Count
        Get
            Count = mData.Count
        End Get
    End Property

    'Requery
    Private Function Requery(Optional ByVal memberQuery As Boolean = True, Optional ByVal deep As Boolean = False, Optional ByVal localQuery As Boolean = False) As Boolean Implements ISAFObject.Requery
        Requery = mData.Requery(memberQuery, deep, localQuery)
    End Function

    'Find
    Private Function Find(ByVal vFind As String, Optional ByVal direction As SAFFindDirectionEnum = 0) As Boolean Implements ISAFObject.Find
        Find = mData.Find(vFind, direction)
    End Function

    'ChangeStructure
    Private Function ChangeStructure(ByVal newFields As ISAFFields) As Boolean Implements ISAFObject.ChangeStructure
        ChangeStructure = mData.ChangeStructure(newFields)
    End Function

    'LinkProperty
    Private ReadOnly Property LinkProperty() As ISAFProperty Implements ISAFObject.LinkProperty
        Get
            LinkProperty = mData.LinkProperty
        End Get
    End Property

    'GetRows
    Private Function GetRows(Optional ByVal rows As Integer = -1, Optional ByVal start As Object = Nothing, Optional ByVal fields As Object = Nothing, Optional ByVal includeBookmarks As Boolean = True) As Object Implements ISAFObject.GetRows
        GetRows = mData.GetRows(rows, start, fields, includeBookmarks)
    End Function

    'Fields
    Private ReadOnly Property Fields() As ISAFFields Implements ISAFObject.Fields
        Get
            Fields = mData.Fields
        End Get
    End Property

    'Field
    Private Sub let_Field(ByVal pIndex As String, ByVal pValue As Object) Implements ISAFObject.let_Field
        ' Goes through the Field setter, so dotted names and object values are handled the same
        ' way as a direct assignment.
        Field(pIndex) = pValue
    End Sub

    Private Property Field(ByVal pIndex As String) As Object Implements ISAFObject.Field
        Get
            Field = mData.Field(pIndex)
        End Get
        Set(ByVal value As Object)
            Dim fieldObject As ISAFObject
            Dim pPos As Integer

            ' Objects other than strings are assigned straight to the inner field, even with a
            ' dotted name. A string is a reference type too, but it is excluded here so that it
            ' takes the path below.
            If IsReference(value) AndAlso Not TypeOf value Is String Then
                mData.Field(pIndex) = value
            Else
                ' Only the first dot splits the name. With "WRFORMULA.ID" the dot is at 10, so the
                ' link field "WRFORMULA" receives field "ID".
                pPos = InStr(1, pIndex, ".")
                If pPos > 0 Then
                    ' saFieldObject is switched on for the inner object before the part before the
                    ' dot is read as an object. This member never switches it off again.
                    mData.let_Attributes(saFieldObject, True)
                    fieldObject = mData.Field(Left(pIndex, pPos - 1))
                    ' Writes the value to the linked object, not to this record.
                    fieldObject.Field(Mid(pIndex, pPos + 1)) = value
                Else
                    ' A plain field name goes to let_Field on the inner object.
                    mData.let_Field(pIndex, value)
                End If
            End If
        End Set
    End Property

    'Order
    Private Property Order() As String Implements ISAFObject.Order
        Get
            Order = mData.Order
        End Get
        Set(ByVal Value As String)
            mData.Order = Value
        End Set
    End Property

    'Filter
    Private Property Filter() As String Implements ISAFObject.Filter
        Get
            Filter = mData.Filter
        End Get
        Set(ByVal Value As String)
            mData.Filter = Value
        End Set
    End Property

    'Query
    Private Property Query() As String Implements ISAFObject.Query
        Get
            Query = mData.Query
        End Get
        Set(ByVal Value As String)
            mData.Query = Value
        End Set
    End Property

    'BOF
    Private ReadOnly Property BOF() As Boolean Implements ISAFObject.BOF
        Get
            BOF = mData.BOF
        End Get
    End Property

    'EOF
    Private ReadOnly Property EOF() As Boolean Implements ISAFObject.EOF
        Get
            EOF = mData.EOF
        End Get
    End Property

    'IsValid
    Private ReadOnly Property IsValid() As Boolean Implements ISAFObject.IsValid
        Get
            Const attrid As SAFTypeLibNET.ISAFObjectAttributeEnum = SAFTypeLibNET.ISAFObjectAttributeEnum.saErrorDescription
            IsValid = mData.IsValid

            If Not IsValid Then
                ' Keeps the inner object's message for Attributes(saErrorDescription). It is only
                ' overwritten on failure, so an earlier message stays after later checks pass.
                mErrorDescription = mData.Attributes(attrid)
                Exit Property
            End If

            If mData.EOF Then IsValid = True
        End Get
    End Property

    'Bookmark
    Private Property Bookmark() As Object Implements ISAFObject.Bookmark
        Get
            Bookmark = mData.Bookmark
        End Get
        Set(ByVal Value As Object)
            mData.Bookmark = Value
        End Set
    End Property

    'let_Attributes
    Private Sub let_Attributes(ByVal pIndex As SAFTypeLibNET.ISAFObjectAttributeEnum, ByVal pValue As Object) Implements ISAFObject.let_Attributes
        ' Goes through the Attributes setter, so object values and plain values are routed the
        ' same way.
        Attributes(pIndex) = pValue
    End Sub

    'Attributes
    Private Property Attributes(ByVal index As ISAFObjectAttributeEnum) As Object Implements ISAFObject.Attributes
        Get
            Dim params As ISAFParams

            ' Four attributes are answered here; every other index falls through to the inner
            ' object.
            Select Case index
                Case ISAFObjectAttributeEnum.saSortOrder
                    ' A new params object on each read. ID is given as both the clustered and the
                    ' primary index, and each I_WPPersonRows_ entry below describes a single-field
                    ' index through Field_1.
                    params = mSAFConnect.Parent.newISAFParams
                    ParamsValue(params, "Clustered") = "ID"
                    ParamsValue(params, "Primary") = "ID"
                    ' These entries match the fields marked INDEX_DUPLICATES in InitFields, apart
                    ' from IDSAFShortCut and IDSAFForms.
                    ParamsValue(params, "I_WPPersonRows_IDAPAYHOLDBACK", "Field_1") = "IDAPAYHOLDBACK"
                    ParamsValue(params, "I_WPPersonRows_IDWRPAYHOLDBACK", "Field_1") = "IDWRPAYHOLDBACK"
                    ParamsValue(params, "I_WPPersonRows_IDAPAYACCOUNT", "Field_1") = "IDAPAYACCOUNT"
                    ParamsValue(params, "I_WPPersonRows_IDWRPAYACCOUNT", "Field_1") = "IDWRPAYACCOUNT"
                    ParamsValue(params, "I_WPPersonRows_IDGRARTICLE", "Field_1") = "IDGRARTICLE"
                    ParamsValue(params, "I_WPPersonRows_IDGRDEPARTMENT", "Field_1") = "IDGRDEPARTMENT"
                    ParamsValue(params, "I_WPPersonRows_IDGRPROJECT", "Field_1") = "IDGRPROJECT"
                    ParamsValue(params, "I_WPPersonRows_IDBRACCOUNT", "Field_1") = "IDBRACCOUNT"
                    ParamsValue(params, "I_WPPersonRows_IDINTERIMACCOUNT", "Field_1") = "IDINTERIMACCOUNT"
                    ParamsValue(params, "I_WPPersonRows_IDEXPENSEACCOUNT", "Field_1") = "IDEXPENSEACCOUNT"
                    ParamsValue(params, "I_WPPersonRows_IDGRCOMPANY", "Field_1") = "IDGRCOMPANY"
                    Attributes = params
                    Exit Property
                Case ISAFObjectAttributeEnum.saErrorDescription
                    Attributes = mErrorDescription
                    Exit Property
                Case ISAFObjectAttributeEnum.saCheckedOut
                    ' Always False here, whatever the inner object holds, as is saReadOnly below.
                    Attributes = False
                    Exit Property
                Case ISAFObjectAttributeEnum.saReadOnly
                    Attributes = False
                    Exit Property
            End Select

            Attributes = mData.Attributes(index)
        End Get
        Set(ByVal Value As Object)
            ' Same split as the Field setter: objects other than strings are assigned; everything
            ' else goes through let_Attributes.
            If IsReference(Value) AndAlso Not TypeOf Value Is String Then
                mData.Attributes(index) = Value
            Else
                mData.let_Attributes(index, Value)
            End If
        End Set
    End Property

    'Tag
    Private Property Tag() As Object Implements ISAFObject.Tag
        Get
            Tag = mData.Tag
        End Get
        Set(ByVal Value As Object)
            mData.Tag = Value
        End Set
    End Property

    'SAFConnect
    Private Property SAFConnect() As ISAFConnect Implements ISAFObject.SAFConnect
        Get
            SAFConnect = mSAFConnect
        End Get
        Set(ByVal Value As ISAFConnect)
            ' Only the first assignment builds the inner object. Later ones replace mSAFConnect
            ' only, and the inner object keeps the connection it was first given.
            mSAFConnect = Value
            If mData Is Nothing Then
                mData = mSAFConnect.GetISAFObjectImpl
                ' The inner object's Parent is set to this wrapper, not to mParent.
                mData.Parent = Me
                mData.SAFConnect = mSAFConnect
                ' Has to come after mData exists, because InitFields writes the schema into
                ' mData.Fields.
                Call InitFields()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Only stores and returns mParent; the inner object is not told about it.
    ''' </summary>
    Private Property Parent() As ISAFObject Implements ISAFObject.Parent
        Get
            Parent = mParent
        End Get
        Set(ByVal Value As ISAFObject)
            mParent = Value
        End Set
    End Property

End Class
