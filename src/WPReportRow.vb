' Defines a COM-visible record object for report rows that wraps a generic ISAFObject obtained
' from the connection and forwards almost every interface member to it. Assigning SAFConnect must
' come first: the first assignment creates the inner object, makes this wrapper its parent and
' calls InitFields, which builds the column and link schema and the base query. Every other member
' reads or writes that inner object, so calling any of them before SAFConnect is set fails with a
' null reference. Only a few members add logic of their own. Execute fills in default parameters,
' the Field setter splits dotted names, IsValid records the error text, and Attributes answers
' four indexes locally, including the index definitions that match the foreign-key columns.
Option Compare Text
Option Explicit On

Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.ServFunctions

''' <summary>
''' ClassInterfaceType.None together with ComDefaultInterface means COM clients see only ISAFObject
''' on this class and create it through the ProgId below; the class's own members are all Private
''' interface implementations, so .NET callers must also go through ISAFObject.
''' </summary>
<System.Runtime.InteropServices.ComVisible(True), _
        System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.None), _
        System.Runtime.InteropServices.ProgId("WPReportRow_NET.WPReportRow"), _
        System.Runtime.InteropServices.ComDefaultInterface(GetType(SAFTypeLibNET.ISAFObject))> Public Class WPReportRow
    Implements SAFTypeLibNET.ISAFObject

    ''' <summary>
    ''' Connection given through the SAFConnect property; besides creating the inner object, its
    ''' Parent is the factory for the parameter objects built in Execute and in the primary-key
    ''' attribute.
    ''' </summary>
    Private mSAFConnect As SAFTypeLibNET.ISAFConnect
    ''' <summary>
    ''' Inner object that does the actual data work; it stays Nothing until SAFConnect is first
    ''' assigned, and it is never replaced afterwards.
    ''' </summary>
    Private mData As SAFTypeLibNET.ISAFObject
    ''' <summary>
    ''' Parent set by callers; it is only stored and returned here and is not passed on to the inner
    ''' object, whose own Parent is this wrapper.
    ''' </summary>
    Private mParent As SAFTypeLibNET.ISAFObject
    ''' <summary>
    ''' Holds the text copied from the inner object the last time IsValid found it invalid; a later
    ''' successful validation does not clear it, so it keeps the last failure's text until the next
    ''' failure overwrites it.
    ''' </summary>
    Private mErrorDescription As String = ""

    ''' <summary>
    ''' Dispatches a named command to the inner object; because params is ByRef, a parameter object
    ''' created here is written back to a caller that passed a Nothing variable.
    ''' </summary>
    Private Function ISAFObject_Execute( _
        ByVal name As String, _
        Optional ByRef params As SAFParamsTypeLib.ISAFParams = Nothing, Optional ByVal pID As Integer = 0) As Object Implements SAFTypeLibNET.ISAFObject.Execute

        ' A supplied params object is used unchanged and pID is then ignored, so the ID is only
        ' injected when the method builds the parameters itself.
        If params Is Nothing Then
            params = mSAFConnect.Parent.newISAFParams
            ' The Integer is converted to Boolean, so any non-zero pID, negative included, is
            ' written; pID = 0 (the default) leaves the new params empty. For example,
            ' Execute("X", Nothing, 42) sends params whose "ID" entry under the "1" qualifier
            ' holds 42.
            If pID Then
                SAFServFunctions.ParamsValue(params, "ID", "1") = pID
            End If
        End If
        ' There is no named case, so every command name goes straight to the inner object; a Case
        ' added above Case Else would intercept that name before it is forwarded.
        Select Case name
            Case Else
                ' The inner call always gets 0 as its ID, because any non-zero pID has already
                ' been placed inside params.
                Return mData.Execute(name, params, 0)
        End Select
    End Function

    ''' <summary>
    ''' Builds the complete schema on the inner object's Fields and sets its query; it is called
    ''' once, from the first SAFConnect assignment, after the inner object has been created and
    ''' connected.
    ''' </summary>
    Private Sub InitFields()
        ' Each field is created with newField, configured inside its own With block, and then
        ' added, so a property set after its Add line would land on the next field instead.
        With mData.Fields
            ' Clearing first means a rerun would rebuild the schema instead of appending duplicate
            ' names to whatever the inner object already holds.
            .Clear()
            Dim lField As SAFTypeLibNET.ISAFField
            ' The ID column is a long, auto-incremented key carrying the primary-key index; it is
            ' the same column named as "Primary" and "Clustered" by the SAFPrimaryKeyAttr
            ' attribute further down.
            lField = .newField
            With lField
                .Name = "ID"
                .FType = SAFTypeLibNET.SAFDataType.SAFLong
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldAutoIncrement) = True
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldKey) = True
                .IndexType = SAFTypeLibNET.IndexTypeEnum.SAFPrimaryKey
            End With
            .Add(lField)
            ' SYS_FLAGS is an integer marked as a key but, unlike ID, it gets no index type.
            lField = .newField
            With lField
                .Name = "SYS_FLAGS"
                .FType = SAFTypeLibNET.SAFDataType.SAFInteger
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldKey) = True
            End With
            .Add(lField)
            ' The money columns come in groups of three (the plain name, then BASE and REF), here
            ' for AAMOUNT, ACCOUNTAMOUNT, AMOUNT and TAXFREEAMOUNT; all are SAFDouble and carry
            ' SAFFieldRchk4d2.
            lField = .newField
            With lField
                .Name = "AAMOUNT"
                .FType = SAFTypeLibNET.SAFDataType.SAFDouble
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldRchk4d2) = True
            End With
            .Add(lField)
            lField = .newField
            With lField
                .Name = "AAMOUNTBASE"
                .FType = SAFTypeLibNET.SAFDataType.SAFDouble
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldRchk4d2) = True
            End With
            .Add(lField)
            lField = .newField
            With lField
                .Name = "AAMOUNTREF"
                .FType = SAFTypeLibNET.SAFDataType.SAFDouble
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldRchk4d2) = True
            End With
            .Add(lField)
            lField = .newField
            With lField
                .Name = "ACCOUNTAMOUNT"
                .FType = SAFTypeLibNET.SAFDataType.SAFDouble
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldRchk4d2) = True
            End With
            .Add(lField)
            lField = .newField
            With lField
                .Name = "ACCOUNTAMOUNTBASE"
                .FType = SAFTypeLibNET.SAFDataType.SAFDouble
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldRchk4d2) = True
            End With
            .Add(lField)
            lField = .newField
            With lField
                .Name = "ACCOUNTAMOUNTREF"
                .FType = SAFTypeLibNET.SAFDataType.SAFDouble
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldRchk4d2) = True
            End With
            .Add(lField)
            lField = .newField
            With lField
                .Name = "AMOUNT"
                .FType = SAFTypeLibNET.SAFDataType.SAFDouble
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldRchk4d2) = True
            End With
            .Add(lField)
            lField = .newField
            With lField
                .Name = "AMOUNTBASE"
                .FType = SAFTypeLibNET.SAFDataType.SAFDouble
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldRchk4d2) = True
            End With
            .Add(lField)
            lField = .newField
            With lField
                .Name = "AMOUNTREF"
                .FType = SAFTypeLibNET.SAFDataType.SAFDouble
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldRchk4d2) = True
            End With
            .Add(lField)
            lField = .newField
            With lField
                ' BANKACCNO is the only string column and the only one with an explicit Size (35);
                ' it still carries the same SAFFieldRchk4d2 attribute as the numeric columns.
                .Name = "BANKACCNO"
                .FType = SAFTypeLibNET.SAFDataType.SAFString
                .Size = 35
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldRchk4d2) = True
            End With
            .Add(lField)
            lField = .newField
            With lField
                ' The date columns (BEGINDATE, DOCDATE, ENDDATE, PAYOUTDATE) are SAFDateTime and
                ' also carry SAFFieldRchk4d2; the attribute is set on every data column from
                ' AAMOUNT through THOURS, whatever its type.
                .Name = "BEGINDATE"
                .FType = SAFTypeLibNET.SAFDataType.SAFDateTime
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldRchk4d2) = True
            End With
            .Add(lField)
            lField = .newField
            With lField
                ' Day, holiday, hour and quantity counts use SAFNumeric rather than SAFDouble,
                ' which sets them apart from the money columns.
                .Name = "CDAYS"
                .FType = SAFTypeLibNET.SAFDataType.SAFNumeric
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldRchk4d2) = True
            End With
            .Add(lField)
            lField = .newField
            With lField
                .Name = "CHOLIDAYS"
                .FType = SAFTypeLibNET.SAFDataType.SAFNumeric
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldRchk4d2) = True
            End With
            .Add(lField)
            lField = .newField
            With lField
                .Name = "CHOURS"
                .FType = SAFTypeLibNET.SAFDataType.SAFNumeric
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldRchk4d2) = True
            End With
            .Add(lField)
            lField = .newField
            With lField
                .Name = "DAYCOUNT"
                .FType = SAFTypeLibNET.SAFDataType.SAFNumeric
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldRchk4d2) = True
            End With
            .Add(lField)
            lField = .newField
            With lField
                .Name = "DOCDATE"
                .FType = SAFTypeLibNET.SAFDataType.SAFDateTime
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldRchk4d2) = True
            End With
            .Add(lField)
            lField = .newField
            With lField
                .Name = "ENDDATE"
                .FType = SAFTypeLibNET.SAFDataType.SAFDateTime
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldRchk4d2) = True
            End With
            .Add(lField)
            lField = .newField
            With lField
                .Name = "HOURCOUNT"
                .FType = SAFTypeLibNET.SAFDataType.SAFNumeric
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldRchk4d2) = True
            End With
            .Add(lField)
            lField = .newField
            With lField
                .Name = "PAYOUTDATE"
                .FType = SAFTypeLibNET.SAFDataType.SAFDateTime
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldRchk4d2) = True
            End With
            .Add(lField)
            lField = .newField
            With lField
                .Name = "QUANTITY"
                .FType = SAFTypeLibNET.SAFDataType.SAFNumeric
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldRchk4d2) = True
            End With
            .Add(lField)
            lField = .newField
            With lField
                .Name = "TAXFREEAMOUNT"
                .FType = SAFTypeLibNET.SAFDataType.SAFDouble
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldRchk4d2) = True
            End With
            .Add(lField)
            lField = .newField
            With lField
                .Name = "TAXFREEAMOUNTBASE"
                .FType = SAFTypeLibNET.SAFDataType.SAFDouble
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldRchk4d2) = True
            End With
            .Add(lField)
            lField = .newField
            With lField
                .Name = "TAXFREEAMOUNTREF"
                .FType = SAFTypeLibNET.SAFDataType.SAFDouble
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldRchk4d2) = True
            End With
            .Add(lField)
            lField = .newField
            With lField
                .Name = "TDAYS"
                .FType = SAFTypeLibNET.SAFDataType.SAFNumeric
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldRchk4d2) = True
            End With
            .Add(lField)
            lField = .newField
            With lField
                .Name = "THOLIDAYS"
                .FType = SAFTypeLibNET.SAFDataType.SAFNumeric
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldRchk4d2) = True
            End With
            .Add(lField)
            lField = .newField
            With lField
                .Name = "THOURS"
                .FType = SAFTypeLibNET.SAFDataType.SAFNumeric
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldRchk4d2) = True
            End With
            .Add(lField)
            lField = .newField
            With lField
                ' Each ID-prefixed long from here on is marked key and link and holds the ID read
                ' by a same-named link field defined later, for example IDGAREGISTER1 for
                ' GAREGISTER1.
                .Name = "IDGAREGISTER1"
                .FType = SAFTypeLibNET.SAFDataType.SAFLong
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldKey) = True
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldLink) = True
            End With
            .Add(lField)
            lField = .newField
            With lField
                .Name = "IDGAREGISTER2"
                .FType = SAFTypeLibNET.SAFDataType.SAFLong
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldKey) = True
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldLink) = True
            End With
            .Add(lField)
            lField = .newField
            With lField
                .Name = "IDGAREGISTER3"
                .FType = SAFTypeLibNET.SAFDataType.SAFLong
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldKey) = True
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldLink) = True
            End With
            .Add(lField)
            lField = .newField
            With lField
                .Name = "IDGAREGISTER4"
                .FType = SAFTypeLibNET.SAFDataType.SAFLong
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldKey) = True
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldLink) = True
            End With
            .Add(lField)
            lField = .newField
            With lField
                .Name = "IDGAREGISTER5"
                .FType = SAFTypeLibNET.SAFDataType.SAFLong
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldKey) = True
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldLink) = True
            End With
            .Add(lField)
            lField = .newField
            With lField
                .Name = "IDGBREGISTER1"
                .FType = SAFTypeLibNET.SAFDataType.SAFLong
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldKey) = True
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldLink) = True
            End With
            .Add(lField)
            lField = .newField
            With lField
                .Name = "IDGBREGISTER2"
                .FType = SAFTypeLibNET.SAFDataType.SAFLong
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldKey) = True
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldLink) = True
            End With
            .Add(lField)
            lField = .newField
            With lField
                .Name = "IDGBREGISTER3"
                .FType = SAFTypeLibNET.SAFDataType.SAFLong
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldKey) = True
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldLink) = True
            End With
            .Add(lField)
            lField = .newField
            With lField
                .Name = "IDGBREGISTER4"
                .FType = SAFTypeLibNET.SAFDataType.SAFLong
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldKey) = True
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldLink) = True
            End With
            .Add(lField)
            lField = .newField
            With lField
                .Name = "IDGBREGISTER5"
                .FType = SAFTypeLibNET.SAFDataType.SAFLong
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldKey) = True
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldLink) = True
            End With
            .Add(lField)
            lField = .newField
            With lField
                ' Five of the ID columns get SAFIndexFK: IDWPPERSONALACCOUNT, IDWPREPORT,
                ' IDGRCOMPANY, IDWDOCUMENTROW and IDWRPERSON. These are exactly the five
                ' I_WPReportRow_ index entries returned by Attributes(SAFPrimaryKeyAttr), so
                ' adding or removing an FK index here should be matched there.
                .Name = "IDWPPERSONALACCOUNT"
                .FType = SAFTypeLibNET.SAFDataType.SAFLong
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldKey) = True
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldLink) = True
                .IndexType = SAFTypeLibNET.IndexTypeEnum.SAFIndexFK
            End With
            .Add(lField)
            lField = .newField
            With lField
                .Name = "IDWPREPORT"
                .FType = SAFTypeLibNET.SAFDataType.SAFLong
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldKey) = True
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldLink) = True
                .IndexType = SAFTypeLibNET.IndexTypeEnum.SAFIndexFK
            End With
            .Add(lField)
            lField = .newField
            With lField
                ' IDSAFUSER and the other link columns without an IndexType are key and link only,
                ' and the primary-key attribute lists no index for them.
                .Name = "IDSAFUSER"
                .FType = SAFTypeLibNET.SAFDataType.SAFLong
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldKey) = True
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldLink) = True
            End With
            .Add(lField)
            lField = .newField
            With lField
                .Name = "IDWORKER"
                .FType = SAFTypeLibNET.SAFDataType.SAFLong
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldKey) = True
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldLink) = True
            End With
            .Add(lField)
            lField = .newField
            With lField
                .Name = "IDGRCOMPANY"
                .FType = SAFTypeLibNET.SAFDataType.SAFLong
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldKey) = True
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldLink) = True
                .IndexType = SAFTypeLibNET.IndexTypeEnum.SAFIndexFK
            End With
            .Add(lField)
            lField = .newField
            With lField
                .Name = "IDBRACCOUNT"
                .FType = SAFTypeLibNET.SAFDataType.SAFLong
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldKey) = True
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldLink) = True
            End With
            .Add(lField)
            lField = .newField
            With lField
                .Name = "IDINTERIMACCOUNT"
                .FType = SAFTypeLibNET.SAFDataType.SAFLong
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldKey) = True
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldLink) = True
            End With
            .Add(lField)
            lField = .newField
            With lField
                .Name = "IDEXPENSEACCOUNT"
                .FType = SAFTypeLibNET.SAFDataType.SAFLong
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldKey) = True
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldLink) = True
            End With
            .Add(lField)
            lField = .newField
            With lField
                .Name = "IDGRDEPARTMENT"
                .FType = SAFTypeLibNET.SAFDataType.SAFLong
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldKey) = True
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldLink) = True
            End With
            .Add(lField)
            lField = .newField
            With lField
                .Name = "IDGRPROJECT"
                .FType = SAFTypeLibNET.SAFDataType.SAFLong
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldKey) = True
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldLink) = True
            End With
            .Add(lField)
            lField = .newField
            With lField
                .Name = "IDDRSTORE"
                .FType = SAFTypeLibNET.SAFDataType.SAFLong
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldKey) = True
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldLink) = True
            End With
            .Add(lField)
            lField = .newField
            With lField
                .Name = "IDGRARTICLE"
                .FType = SAFTypeLibNET.SAFDataType.SAFLong
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldKey) = True
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldLink) = True
            End With
            .Add(lField)
            lField = .newField
            With lField
                .Name = "IDWDOCUMENTROW"
                .FType = SAFTypeLibNET.SAFDataType.SAFLong
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldKey) = True
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldLink) = True
                .IndexType = SAFTypeLibNET.IndexTypeEnum.SAFIndexFK
            End With
            .Add(lField)
            lField = .newField
            With lField
                .Name = "IDWRINCOME"
                .FType = SAFTypeLibNET.SAFDataType.SAFLong
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldKey) = True
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldLink) = True
            End With
            .Add(lField)
            lField = .newField
            With lField
                .Name = "IDGRBANK"
                .FType = SAFTypeLibNET.SAFDataType.SAFLong
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldKey) = True
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldLink) = True
            End With
            .Add(lField)
            lField = .newField
            With lField
                .Name = "IDWRPAYACCOUNT"
                .FType = SAFTypeLibNET.SAFDataType.SAFLong
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldKey) = True
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldLink) = True
            End With
            .Add(lField)
            lField = .newField
            With lField
                .Name = "IDWRPAYHOLDBACK"
                .FType = SAFTypeLibNET.SAFDataType.SAFLong
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldKey) = True
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldLink) = True
            End With
            .Add(lField)
            lField = .newField
            With lField
                .Name = "IDWRPERSON"
                .FType = SAFTypeLibNET.SAFDataType.SAFLong
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldKey) = True
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldLink) = True
                .IndexType = SAFTypeLibNET.IndexTypeEnum.SAFIndexFK
            End With
            .Add(lField)
            lField = .newField
            With lField
                ' Link fields hold no column value of their own. LinkObject names the target
                ' object, SAFLinkResultOne expects a single record, and LinkQuery "ID=<?>" is
                ' resolved through LinkProperty, which pairs the target's ID with this row's
                ' IDGAREGISTER1 column; a row whose IDGAREGISTER1 is 17 resolves to the
                ' GAREGISTER1 record with ID=17.
                .Name = "GAREGISTER1"
                .FType = SAFTypeLibNET.SAFDataType.SAFLink
                .LinkObject = "GAREGISTER1"
                .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.SAFLinkResultOne
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDGAREGISTER1"
                End With
            End With
            .Add(lField)
            lField = .newField
            With lField
                .Name = "GAREGISTER2"
                .FType = SAFTypeLibNET.SAFDataType.SAFLink
                .LinkObject = "GAREGISTER2"
                .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.SAFLinkResultOne
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDGAREGISTER2"
                End With
            End With
            .Add(lField)
            lField = .newField
            With lField
                .Name = "GAREGISTER3"
                .FType = SAFTypeLibNET.SAFDataType.SAFLink
                .LinkObject = "GAREGISTER3"
                .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.SAFLinkResultOne
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDGAREGISTER3"
                End With
            End With
            .Add(lField)
            lField = .newField
            With lField
                .Name = "GAREGISTER4"
                .FType = SAFTypeLibNET.SAFDataType.SAFLink
                .LinkObject = "GAREGISTER4"
                .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.SAFLinkResultOne
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDGAREGISTER4"
                End With
            End With
            .Add(lField)
            lField = .newField
            With lField
                .Name = "GAREGISTER5"
                .FType = SAFTypeLibNET.SAFDataType.SAFLink
                .LinkObject = "GAREGISTER5"
                .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.SAFLinkResultOne
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDGAREGISTER5"
                End With
            End With
            .Add(lField)
            lField = .newField
            With lField
                .Name = "GBREGISTER1"
                .FType = SAFTypeLibNET.SAFDataType.SAFLink
                .LinkObject = "GBREGISTER1"
                .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.SAFLinkResultOne
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDGBREGISTER1"
                End With
            End With
            .Add(lField)
            lField = .newField
            With lField
                .Name = "GBREGISTER2"
                .FType = SAFTypeLibNET.SAFDataType.SAFLink
                .LinkObject = "GBREGISTER2"
                .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.SAFLinkResultOne
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDGBREGISTER2"
                End With
            End With
            .Add(lField)
            lField = .newField
            With lField
                .Name = "GBREGISTER3"
                .FType = SAFTypeLibNET.SAFDataType.SAFLink
                .LinkObject = "GBREGISTER3"
                .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.SAFLinkResultOne
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDGBREGISTER3"
                End With
            End With
            .Add(lField)
            lField = .newField
            With lField
                .Name = "GBREGISTER4"
                .FType = SAFTypeLibNET.SAFDataType.SAFLink
                .LinkObject = "GBREGISTER4"
                .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.SAFLinkResultOne
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDGBREGISTER4"
                End With
            End With
            .Add(lField)
            lField = .newField
            With lField
                .Name = "GBREGISTER5"
                .FType = SAFTypeLibNET.SAFDataType.SAFLink
                .LinkObject = "GBREGISTER5"
                .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.SAFLinkResultOne
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDGBREGISTER5"
                End With
            End With
            .Add(lField)
            lField = .newField
            With lField
                .Name = "WPPERSONALACCOUNT"
                .FType = SAFTypeLibNET.SAFDataType.SAFLink
                .LinkObject = "WPPERSONALACCOUNT"
                .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.SAFLinkResultOne
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDWPPERSONALACCOUNT"
                End With
            End With
            .Add(lField)
            lField = .newField
            With lField
                .Name = "WPREPORT"
                .FType = SAFTypeLibNET.SAFDataType.SAFLink
                .LinkObject = "WPREPORT"
                .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.SAFLinkResultOne
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDWPREPORT"
                End With
            End With
            .Add(lField)
            lField = .newField
            With lField
                .Name = "SAFUSER"
                .FType = SAFTypeLibNET.SAFDataType.SAFLink
                .LinkObject = "SAFUSER"
                .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.SAFLinkResultOne
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDSAFUSER"
                End With
            End With
            .Add(lField)
            lField = .newField
            With lField
                ' The field is named WORKER and is fed by IDWORKER, but it links to EREMPLOYEE;
                ' the field name and the target object name do not have to match.
                .Name = "WORKER"
                .FType = SAFTypeLibNET.SAFDataType.SAFLink
                .LinkObject = "EREMPLOYEE"
                .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.SAFLinkResultOne
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDWORKER"
                End With
            End With
            .Add(lField)
            lField = .newField
            With lField
                .Name = "GRCOMPANY"
                .FType = SAFTypeLibNET.SAFDataType.SAFLink
                .LinkObject = "GRCOMPANY"
                .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.SAFLinkResultOne
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDGRCOMPANY"
                End With
            End With
            .Add(lField)
            lField = .newField
            With lField
                .Name = "BRACCOUNT"
                .FType = SAFTypeLibNET.SAFDataType.SAFLink
                .LinkObject = "BRACCOUNT"
                .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.SAFLinkResultOne
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDBRACCOUNT"
                End With
            End With
            .Add(lField)
            lField = .newField
            With lField
                ' INTERIMACCOUNT and EXPENSEACCOUNT both point at BRACCOUNT, just like the
                ' BRACCOUNT field; the three differ only in which ID column supplies the query
                ' value.
                .Name = "INTERIMACCOUNT"
                .FType = SAFTypeLibNET.SAFDataType.SAFLink
                .LinkObject = "BRACCOUNT"
                .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.SAFLinkResultOne
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDINTERIMACCOUNT"
                End With
            End With
            .Add(lField)
            lField = .newField
            With lField
                .Name = "EXPENSEACCOUNT"
                .FType = SAFTypeLibNET.SAFDataType.SAFLink
                .LinkObject = "BRACCOUNT"
                .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.SAFLinkResultOne
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDEXPENSEACCOUNT"
                End With
            End With
            .Add(lField)
            lField = .newField
            With lField
                .Name = "GRDEPARTMENT"
                .FType = SAFTypeLibNET.SAFDataType.SAFLink
                .LinkObject = "GRDEPARTMENT"
                .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.SAFLinkResultOne
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDGRDEPARTMENT"
                End With
            End With
            .Add(lField)
            lField = .newField
            With lField
                .Name = "GRPROJECT"
                .FType = SAFTypeLibNET.SAFDataType.SAFLink
                .LinkObject = "GRPROJECT"
                .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.SAFLinkResultOne
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDGRPROJECT"
                End With
            End With
            .Add(lField)
            lField = .newField
            With lField
                .Name = "DRSTORE"
                .FType = SAFTypeLibNET.SAFDataType.SAFLink
                .LinkObject = "DRSTORE"
                .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.SAFLinkResultOne
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDDRSTORE"
                End With
            End With
            .Add(lField)
            lField = .newField
            With lField
                .Name = "GRARTICLE"
                .FType = SAFTypeLibNET.SAFDataType.SAFLink
                .LinkObject = "GRARTICLE"
                .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.SAFLinkResultOne
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDGRARTICLE"
                End With
            End With
            .Add(lField)
            lField = .newField
            With lField
                .Name = "WDOCUMENTROW"
                .FType = SAFTypeLibNET.SAFDataType.SAFLink
                .LinkObject = "WDOCUMENTROW"
                .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.SAFLinkResultOne
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDWDOCUMENTROW"
                End With
            End With
            .Add(lField)
            lField = .newField
            With lField
                .Name = "WRINCOME"
                .FType = SAFTypeLibNET.SAFDataType.SAFLink
                .LinkObject = "WRINCOME"
                .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.SAFLinkResultOne
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDWRINCOME"
                End With
            End With
            .Add(lField)
            lField = .newField
            With lField
                .Name = "GRBANK"
                .FType = SAFTypeLibNET.SAFDataType.SAFLink
                .LinkObject = "GRBANK"
                .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.SAFLinkResultOne
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDGRBANK"
                End With
            End With
            .Add(lField)
            lField = .newField
            With lField
                .Name = "WRPAYACCOUNT"
                .FType = SAFTypeLibNET.SAFDataType.SAFLink
                .LinkObject = "WRPAYACCOUNT"
                .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.SAFLinkResultOne
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDWRPAYACCOUNT"
                End With
            End With
            .Add(lField)
            lField = .newField
            With lField
                .Name = "WRPAYHOLDBACK"
                .FType = SAFTypeLibNET.SAFDataType.SAFLink
                .LinkObject = "WRPAYHOLDBACK"
                .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.SAFLinkResultOne
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDWRPAYHOLDBACK"
                End With
            End With
            .Add(lField)
            lField = .newField
            With lField
                .Name = "WRPERSON"
                .FType = SAFTypeLibNET.SAFDataType.SAFLink
                .LinkObject = "WRPERSON"
                .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.SAFLinkResultOne
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDWRPERSON"
                End With
            End With
            .Add(lField)
        End With
        ' Set only after the fields exist, and it selects every table column; the Query property
        ' setter can later replace this text entirely.
        mData.Query = "SELECT * FROM WPREPORTROW"
    End Sub
    ''' <summary>
    ''' Returns a fixed type name, independent of the inner object's state and available even before
    ''' SAFConnect is set.
    ''' </summary>
    Private ReadOnly Property ISAFObject_SAFType() As String Implements SAFTypeLibNET.ISAFObject.SAFType
        Get
            Return "WPReportRow"
        End Get
    End Property

    ''' <summary>
    ''' Init and the other members below it are pure pass-throughs, so their results and failure
    ''' behaviour are whatever the inner object gives, and all of them need SAFConnect to have been
    ''' assigned first.
    ''' </summary>
    Private Function ISAFObject_Init() As Boolean Implements SAFTypeLibNET.ISAFObject.Init
        Return mData.Init
    End Function

    ''' <summary>
    ''' The local variable adds no step; the inner object's AddNew result is returned unchanged.
    ''' </summary>
    Private Function ISAFObject_AddNew() As Boolean Implements SAFTypeLibNET.ISAFObject.AddNew
        Dim lResult As Boolean
        lResult = mData.AddNew
        Return lResult
    End Function

    ''' <summary>
    ''' Saving is left entirely to the inner object; this wrapper does not check or adjust field
    ''' values before the update.
    ''' </summary>
    Private Function ISAFObject_Update() As Boolean Implements SAFTypeLibNET.ISAFObject.Update

        Dim lResult As Boolean
        lResult = mData.Update
        Return lResult
    End Function

    Private Function ISAFObject_CancelUpdate() As Boolean Implements SAFTypeLibNET.ISAFObject.CancelUpdate
        Return mData.CancelUpdate
    End Function

    Private Function ISAFObject_Delete() As Boolean Implements SAFTypeLibNET.ISAFObject.Delete
        Return mData.Delete
    End Function

    ''' <summary>
    ''' Both the offset and the optional start (Nothing when omitted) are forwarded as they are.
    ''' </summary>
    Private Function ISAFObject_Move(ByVal off As Integer, Optional ByVal start As Object = Nothing) As Boolean Implements SAFTypeLibNET.ISAFObject.Move
        Return mData.Move(off, start)
    End Function

    Private Function ISAFObject_FirstRec() As Boolean Implements SAFTypeLibNET.ISAFObject.FirstRec
        Return mData.FirstRec
    End Function

    Private Function ISAFObject_LastRec() As Boolean Implements SAFTypeLibNET.ISAFObject.LastRec
        Return mData.LastRec
    End Function

    Private Function ISAFObject_PrevRec() As Boolean Implements SAFTypeLibNET.ISAFObject.PrevRec
        Return mData.PrevRec
    End Function

    Private Function ISAFObject_NextRec() As Boolean Implements SAFTypeLibNET.ISAFObject.NextRec
        Return mData.NextRec
    End Function

    ''' <summary>
    ''' Count is the inner object's record count for its current query and filter.
    ''' </summary>
    Private ReadOnly Property ISAFObject_Count() As Integer Implements SAFTypeLibNET.ISAFObject.Count
        Get
            Return mData.Count
        End Get
    End Property

    ''' <summary>
    ''' The defaults declared here (memberQuery True, deep False, localQuery False) are the values
    ''' the inner object receives when a caller omits them.
    ''' </summary>
    Private Function ISAFObject_Requery(Optional ByVal memberQuery As Boolean = True, Optional ByVal deep As Boolean = False, Optional ByVal localQuery As Boolean = False) As Boolean Implements SAFTypeLibNET.ISAFObject.Requery
        Return mData.Requery(memberQuery, deep, localQuery)
    End Function

    ''' <summary>
    ''' When no direction is given the search uses SAFFindFirst, and the result reports whether the
    ''' inner object found a match.
    ''' </summary>
    Private Function ISAFObject_Find(ByVal vFind As String, Optional ByVal direction As SAFTypeLibNET.SAFFindDirectionEnum = SAFTypeLibNET.SAFFindDirectionEnum.SAFFindFirst) As Boolean Implements SAFTypeLibNET.ISAFObject.Find
        Return mData.Find(vFind, direction)
    End Function

    ''' <summary>
    ''' Only the inner object's structure changes; InitFields is not run again, so the schema
    ''' defined in this file is not restored afterwards.
    ''' </summary>
    Private Function ISAFObject_ChangeStructure(ByVal newFields As SAFTypeLibNET.ISAFFields) As Boolean Implements SAFTypeLibNET.ISAFObject.ChangeStructure
        Return mData.ChangeStructure(newFields)
    End Function

    ''' <summary>
    ''' Gives the inner object's own link property, not one of the LinkProperty objects configured
    ''' on the link fields in InitFields.
    ''' </summary>
    Private ReadOnly Property ISAFObject_LinkProperty() As SAFTypeLibNET.ISAFProperty Implements SAFTypeLibNET.ISAFObject.LinkProperty
        Get
            Return mData.LinkProperty
        End Get

    End Property

    ''' <summary>
    ''' Defaults are forwarded as written: rows -1, start and fields Nothing, bookmarks included.
    ''' </summary>
    Private Function ISAFObject_GetRows(Optional ByVal rows As Integer = -1, Optional ByVal start As Object = Nothing, Optional ByVal fields As Object = Nothing, Optional ByVal includeBookmarks As Boolean = True) As Object Implements SAFTypeLibNET.ISAFObject.GetRows
        Return mData.GetRows(rows, start, fields, includeBookmarks)
    End Function

    ''' <summary>
    ''' Returns the inner object's Fields, the collection InitFields filled; callers that change it
    ''' change this object's schema.
    ''' </summary>
    Private ReadOnly Property ISAFObject_Fields() As SAFTypeLibNET.ISAFFields Implements SAFTypeLibNET.ISAFObject.Fields
        Get
            Return mData.Fields
        End Get
    End Property

    ''' <summary>
    ''' Routes through the Field property setter so that let_Field and direct assignment share the
    ''' same string/object and dotted-name handling.
    ''' </summary>
    Private Sub ISAFObject_let_Field(ByVal pIndex As String, ByVal pValue As Object) Implements SAFTypeLibNET.ISAFObject.let_Field
        ISAFObject_Field(pIndex) = pValue
    End Sub

    ''' <summary>
    ''' Reading goes straight to the inner object, including dotted names; only writing splits them
    ''' here.
    ''' </summary>
    Private Property ISAFObject_Field(ByVal pIndex As String) As Object Implements SAFTypeLibNET.ISAFObject.Field
        Get
            Return mData.Field(pIndex)
        End Get
        Set(ByVal value As Object)
            ' Non-string object references are assigned through the inner Field property, while
            ' strings (references in .NET but values here) and value types go through let_Field.
            If IsReference(value) AndAlso Not (TypeOf value Is String) Then
                mData.Field(pIndex) = value
            Else
                ' A dot marks a path into a linked record. For "WRPERSON.NAME" lPoz is 9, Left
                ' gives "WRPERSON" and Mid gives "NAME", so NAME is set on the record behind the
                ' WRPERSON link field. Only the first dot splits the name, so anything after it is
                ' passed whole to the linked object.
                If InStr(1, pIndex, ".", CompareMethod.Binary) > 0 Then
                    Dim lObject As SAFTypeLibNET.ISAFObject
                    Dim lPoz As Integer
                    ' This attribute is switched on before the linked object is fetched and is not
                    ' reset afterwards, so it stays on for the inner object's later work.
                    mData.let_Attributes(SAFTypeLibNET.ISAFObjectAttributeEnum.SAFUseQuerySpaceAttr, True)
                    lPoz = InStr(1, pIndex, ".", CompareMethod.Binary)
                    ' The prefix must name a field whose value is an ISAFObject. A plain column
                    ' makes this conversion throw, and a link that resolves to Nothing makes the
                    ' next line throw.
                    lObject = mData.Field(Left(pIndex, lPoz - 1))
                    lObject.Field(Mid(pIndex, lPoz + 1)) = value
                Else
                    ' A name without a dot is an ordinary column on this row.
                    mData.let_Field(pIndex, value)
                End If
            End If
            Exit Property
        End Set

    End Property
    ''' <summary>
    ''' Sort order, filter and query are stored only on the inner object; setting Query here
    ''' replaces the SELECT that InitFields installed.
    ''' </summary>
    Private Property ISAFObject_Order() As String Implements SAFTypeLibNET.ISAFObject.Order
        Get
            Return mData.Order
        End Get
        Set(ByVal value As String)
            mData.Order = value
        End Set
    End Property

    Private Property ISAFObject_FILTER() As String Implements SAFTypeLibNET.ISAFObject.Filter
        Get
            Return mData.FILTER
        End Get
        Set(ByVal pvalue As String)
            mData.FILTER = pvalue
        End Set
    End Property

    Private Property ISAFObject_Query() As String Implements SAFTypeLibNET.ISAFObject.Query
        Get
            Return mData.Query
        End Get
        Set(ByVal pvalue As String)
            mData.Query = pvalue
        End Set
    End Property

    ''' <summary>
    ''' BOF and EOF properties report the inner object's real position, whereas
    ''' Attributes(SAFBOFAttr) and Attributes(SAFEOFAttr) below always return False.
    ''' </summary>
    Private ReadOnly Property ISAFObject_BOF() As Boolean Implements SAFTypeLibNET.ISAFObject.BOF
        Get
            Return mData.BOF
        End Get
    End Property

    Private ReadOnly Property ISAFObject_EOF() As Boolean Implements SAFTypeLibNET.ISAFObject.EOF
        Get
            Return mData.EOF
        End Get
    End Property

    ''' <summary>
    ''' The result depends only on the inner IsValid. On failure its error text is saved for
    ''' Attributes(SAFErrorDescriptionAttr) and False is returned. Past that check lResult is True,
    ''' so both branches of the EOF test return True.
    ''' </summary>
    Private ReadOnly Property ISAFObject_IsValid() As Boolean Implements SAFTypeLibNET.ISAFObject.IsValid
        Get
            Dim lResult As Boolean = mData.IsValid
            If Not lResult Then
                ' The text is copied at validation time, so a later read of the error attribute
                ' returns this copy even after the inner object's own text has changed.
                mErrorDescription = mData.Attributes(SAFTypeLibNET.ISAFObjectAttributeEnum.SAFErrorDescriptionAttr)
                Return False
            End If
            If mData.EOF Then
                Return True
            Else
                Return lResult
            End If
        End Get
    End Property
    ''' <summary>
    ''' Bookmark values are opaque here: they are read from and written to the inner object without
    ''' interpretation.
    ''' </summary>
    Private Property ISAFObject_Bookmark() As Object Implements SAFTypeLibNET.ISAFObject.Bookmark
        Get
            Return mData.Bookmark
        End Get
        Set(ByVal pvalue As Object)
            mData.Bookmark = pvalue
        End Set
    End Property

    ''' <summary>
    ''' Routes through the Attributes property setter so both write paths pick the same inner call
    ''' for objects versus plain values.
    ''' </summary>
    Private Sub ISAFObject_let_Attributes(ByVal pIndex As SAFTypeLibNET.ISAFObjectAttributeEnum, ByVal pValue As Object) Implements SAFTypeLibNET.ISAFObject.let_Attributes
        ISAFObject_Attributes(pIndex) = pValue
    End Sub

    ''' <summary>
    ''' Four indexes are answered locally and every other index is forwarded. The locally answered
    ''' ones ignore anything written through the setter, because the setter always writes to the
    ''' inner object.
    ''' </summary>
    Private Property ISAFObject_Attributes(ByVal index As SAFTypeLibNET.ISAFObjectAttributeEnum) As Object Implements SAFTypeLibNET.ISAFObject.Attributes
        Get
            Dim lDefs As SAFParamsTypeLib.ISAFParams
            Select Case index
                Case SAFTypeLibNET.ISAFObjectAttributeEnum.SAFPrimaryKeyAttr
                    ' A new parameter object is built on every read, so changes a caller makes to
                    ' the returned definitions do not persist. ID is the primary and clustered
                    ' key, and each extra index is named I_WPReportRow_ plus its column, with that
                    ' column as Field_1.
                    lDefs = mSAFConnect.Parent.newISAFParams
                    SAFServFunctions.ParamsValue(lDefs, "Clustered") = "ID"
                    SAFServFunctions.ParamsValue(lDefs, "Primary") = "ID"
                    SAFServFunctions.ParamsValue(lDefs, "I_WPReportRow_IDWPPERSONALACCOUNT", "Field_1") = "IDWPPERSONALACCOUNT"
                    SAFServFunctions.ParamsValue(lDefs, "I_WPReportRow_IDWPREPORT", "Field_1") = "IDWPREPORT"
                    SAFServFunctions.ParamsValue(lDefs, "I_WPReportRow_IDGRCOMPANY", "Field_1") = "IDGRCOMPANY"
                    SAFServFunctions.ParamsValue(lDefs, "I_WPReportRow_IDWDOCUMENTROW", "Field_1") = "IDWDOCUMENTROW"
                    SAFServFunctions.ParamsValue(lDefs, "I_WPReportRow_IDWRPERSON", "Field_1") = "IDWRPERSON"
                    Return lDefs
                Case SAFTypeLibNET.ISAFObjectAttributeEnum.SAFErrorDescriptionAttr
                    ' Returns the text saved by the last failing IsValid; it is an empty string
                    ' until a validation has failed.
                    Return mErrorDescription
                Case SAFTypeLibNET.ISAFObjectAttributeEnum.SAFEOFAttr
                    ' Fixed at False whatever the record position; callers needing the real
                    ' position must use the BOF and EOF properties.
                    Return False
                Case SAFTypeLibNET.ISAFObjectAttributeEnum.SAFBOFAttr
                    Return False
                Case Else
                    Return mData.Attributes(index)

            End Select
        End Get
        Set(ByVal value As Object)
            ' Applies the same split as the Field setter: non-string objects go through the
            ' property assignment and plain values go through let_Attributes.
            If IsReference(value) AndAlso Not (TypeOf value Is String) Then
                mData.Attributes(index) = value
            Else
                mData.let_Attributes(index, value)
            End If
            Exit Property
        End Set

    End Property
    ''' <summary>
    ''' Tag is kept on the inner object, not in a field of this wrapper.
    ''' </summary>
    Private Property ISAFObject_Tag() As Object Implements SAFTypeLibNET.ISAFObject.Tag
        Get
            Return mData.Tag
        End Get
        Set(ByVal pvalue As Object)
            mData.Tag = pvalue
        End Set
    End Property
    Private Property ISAFObject_SAFConnect() As SAFTypeLibNET.ISAFConnect Implements SAFTypeLibNET.ISAFObject.SAFConnect
        Get
            Return mSAFConnect
        End Get
        Set(ByVal value As SAFTypeLibNET.ISAFConnect)
            ' The connection is always replaced, but only the first assignment builds the inner
            ' object; later assignments leave the inner object connected to the first connection
            ' and do not rebuild the schema.
            mSAFConnect = value
            ' Guarding on mData keeps InitFields from running a second time. Assigning Nothing as
            ' the first value fails on the next line, because the inner object has to come from
            ' the connection.
            If mData Is Nothing Then
                mData = mSAFConnect.GetISAFObjectImpl
                ' The inner object's parent is this wrapper, so anything it does through its
                ' parent reaches these interface members. The wrapper's own parent is kept
                ' separately in mParent.
                mData.Parent = Me
                mData.SAFConnect = mSAFConnect
                ' This must follow the two lines above, because the fields are created through the
                ' inner object's Fields collection, which exists only once the object has been
                ' obtained and connected.
                InitFields()
            End If
        End Set
    End Property
    ''' <summary>
    ''' Stored and returned only; changing it does not affect the inner object, whose parent remains
    ''' this wrapper.
    ''' </summary>
    Private Property ISAFObject_Parent() As SAFTypeLibNET.ISAFObject Implements SAFTypeLibNET.ISAFObject.Parent
        Get
            Return mParent
        End Get
        Set(ByVal value As SAFTypeLibNET.ISAFObject)
            mParent = value
        End Set
    End Property

End Class
