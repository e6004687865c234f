Option Strict Off
Option Explicit On

Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.ServFunctions
Imports System.Runtime.InteropServices

''' <summary>
''' COM-visible row object. ClassInterfaceType.None exposes no generated class interface, so COM
''' clients created through this ProgId reach it only via ISAFObject. Nearly every member forwards
''' to mData, so SAFConnect must be assigned before anything else is called.
''' </summary>
<ClassInterface(ClassInterfaceType.None), ComVisible(True), ProgId("WQReportRow_NET.WQReportRow"), ComDefaultInterface(GetType(ISAFObject))> _
Public Class WQReportRow
Implements ISAFObject

    'local variable(s) to hold property value(s)
    Private mSAFConnect As ISAFConnect
    ''' <summary>
    ''' Engine object created by the first SAFConnect assignment. It is Nothing until then, and
    ''' every forwarding member below depends on it.
    ''' </summary>
    Private mData As ISAFObject
    ''' <summary>
    ''' Held only for the Parent property, while mData's own Parent is set to this wrapper.
    ''' </summary>
    Private mParent As ISAFObject

    ''' <summary>
    ''' Last validation message copied from the engine by IsValid and returned for
    ''' isafErrorDescription.
    ''' </summary>
    Private mErrorDescription As String


    ''' <summary>
    ''' Starts the error text as an empty string, so isafErrorDescription never returns Nothing
    ''' before the first failed validation.
    ''' </summary>
    Public Sub New()
        mErrorDescription = ""
    End Sub

    ''' <summary>
    ''' Runs a named engine command. params is ByRef, so when the caller passes none, the params
    ''' object made here from the connection is also handed back to the caller.
    ''' </summary>
    Private Function ISAFObject_Execute(ByVal name As String, Optional ByRef params As ISAFParams = Nothing, Optional ByVal pID As Integer = 0) As Object Implements ISAFObject.Execute
        If params Is Nothing Then
            params = mSAFConnect.Parent.newISAFParams
            ' pID is stored under the path "ID", "1" only when it is nonzero and only when no
            ' params were given. A caller that passes its own params must put the ID in them
            ' itself.
            If pID <> 0 Then
                SAFServFunctions.ParamsValue(params, New String() {"ID", "1"}) = pID
            End If
        End If

        ' No names are handled here, so every command, known or not, reaches the engine unchanged.
        Select Case name
        End Select

        Return mData.Execute(name, params)
    End Function

    ''' <summary>
    ''' Declares the column list, then the base query. Called once, from the first SAFConnect
    ''' assignment, after mData has its Parent and connection.
    ''' </summary>
    Private Sub InitFields()
        Dim oField As ISAFField
        Dim oFields As ISAFFields

        oFields = mData.Fields

        ' Drops any fields the engine already holds, so the list built below is the complete set.
        oFields.Clear()

        'ID()
        oField = oFields.newField
        With oField
            ' Primary key, auto-incremented and flagged no-update. IndexType 2 matches the
            ' "Primary" = "ID" entry in the isafClusteredEmpty attribute.
            .name = "ID"
            .FType = SAFDataType.saftInt
            .Attributes(ISAFFieldAttributeEnum.isafAutoInc) = True
            .Attributes(ISAFFieldAttributeEnum.isafNoUpdate) = True
            .IndexType = 2
        End With
        'set object field to collection
        oFields.Add(oField)

        'SYS_FLAGS()
        oField = oFields.newField
        With oField
            ' Flagged no-update like the key, but with no transaction flag and no index.
            .name = "SYS_FLAGS"
            .FType = SAFDataType.saftLong
            .Attributes(ISAFFieldAttributeEnum.isafNoUpdate) = True
        End With
        'set object field to collection
        oFields.Add(oField)

        'segment EnPersonAccountAmount
        oField = oFields.newField
        'Set object field properties...
        With oField
            ' The amount, date and count columns carry isafTransaction. The link ID columns
            ' further down carry isafNoUpdate and isafForeignKey instead.
            .name = "ACCOUNTAMOUNT"
            .FType = SAFDataType.saftCurrency
            .Attributes(ISAFFieldAttributeEnum.isafTransaction) = True
        End With
        'set object field to collection
        oFields.Add(oField)

        'segment EnPersonAccountAmountBase
        oField = oFields.newField
        'Set object field properties...
        With oField
            .name = "ACCOUNTAMOUNTBASE"
            .FType = SAFDataType.saftCurrency
            .Attributes(ISAFFieldAttributeEnum.isafTransaction) = True
        End With
        'set object field to collection
        oFields.Add(oField)

        'segment EnPersonAccountAmountRef
        oField = oFields.newField
        'Set object field properties...
        With oField
            .name = "ACCOUNTAMOUNTREF"
            .FType = SAFDataType.saftCurrency
            .Attributes(ISAFFieldAttributeEnum.isafTransaction) = True
        End With
        'set object field to collection
        oFields.Add(oField)

        'segment EnPersonAmount
        oField = oFields.newField
        'Set object field properties...
        With oField
            .name = "AMOUNT"
            .FType = SAFDataType.saftCurrency
            .Attributes(ISAFFieldAttributeEnum.isafTransaction) = True
        End With
        'set object field to collection
        oFields.Add(oField)

        'segment EnPersonAmountBase
        oField = oFields.newField
        'Set object field properties...
        With oField
            .name = "AMOUNTBASE"
            .FType = SAFDataType.saftCurrency
            .Attributes(ISAFFieldAttributeEnum.isafTransaction) = True
        End With
        'set object field to collection
        oFields.Add(oField)

        'segment EnPersonAmountRef
        oField = oFields.newField
        'Set object field properties...
        With oField
            .name = "AMOUNTREF"
            .FType = SAFDataType.saftCurrency
            .Attributes(ISAFFieldAttributeEnum.isafTransaction) = True
        End With
        'set object field to collection
        oFields.Add(oField)

        'segment EnPersonBeginDate
        oField = oFields.newField
        'Set object field properties...
        With oField
            .name = "BEGINDATE"
            .FType = SAFDataType.saftDate
            .Attributes(ISAFFieldAttributeEnum.isafTransaction) = True
        End With
        'set object field to collection
        oFields.Add(oField)

        'segment EnPersonDayCount
        oField = oFields.newField
        'Set object field properties...
        With oField
            .name = "DAYCOUNT"
            .FType = SAFDataType.saftInt
            .Attributes(ISAFFieldAttributeEnum.isafTransaction) = True
        End With
        'set object field to collection
        oFields.Add(oField)

        'segment EnPersonDescr
        oField = oFields.newField
        'Set object field properties...
        With oField
            ' DESCRIPTION and JOBCODE are the only sized strings, at 127, and the only columns
            ' allowed to be null.
            .name = "DESCRIPTION"
            .FType = SAFDataType.saftString
            .Size = 127
            .Attributes(ISAFFieldAttributeEnum.isafCanNull) = True
            .Attributes(ISAFFieldAttributeEnum.isafTransaction) = True
        End With
        'set object field to collection
        oFields.Add(oField)

        'segment EnPersonEndDate
        oField = oFields.newField
        'Set object field properties...
        With oField
            .name = "ENDDATE"
            .FType = SAFDataType.saftDate
            .Attributes(ISAFFieldAttributeEnum.isafTransaction) = True
        End With
        'set object field to collection
        oFields.Add(oField)

        'segment EnPersonHourCount
        oField = oFields.newField
        'Set object field properties...
        With oField
            .name = "HOURCOUNT"
            ' HOURCOUNT and QUANTITY are doubles and can hold fractions, while DAYCOUNT is an
            ' integer.
            .FType = SAFDataType.saftDouble
            .Attributes(ISAFFieldAttributeEnum.isafTransaction) = True
        End With
        'set object field to collection
        oFields.Add(oField)

        'segment EnPersonJobCode
        oField = oFields.newField
        'Set object field properties...
        With oField
            .name = "JOBCODE"
            .FType = SAFDataType.saftString
            .Size = 127
            .Attributes(ISAFFieldAttributeEnum.isafCanNull) = True
            .Attributes(ISAFFieldAttributeEnum.isafTransaction) = True
        End With
        'set object field to collection
        oFields.Add(oField)

        'segment EnPersonPayoutDate
        oField = oFields.newField
        'Set object field properties...
        With oField
            .name = "PAYOUTDATE"
            .FType = SAFDataType.saftDate
            .Attributes(ISAFFieldAttributeEnum.isafTransaction) = True
        End With
        'set object field to collection
        oFields.Add(oField)

        'segment EnTEntryQuantity
        oField = oFields.newField
        'Set object field properties...
        With oField
            .name = "QUANTITY"
            .FType = SAFDataType.saftDouble
            .Attributes(ISAFFieldAttributeEnum.isafTransaction) = True
        End With
        'set object field to collection
        oFields.Add(oField)

        'segment EnPersonTaxFreeAmount
        oField = oFields.newField
        'Set object field properties...
        With oField
            .name = "TAXFREEAMOUNT"
            .FType = SAFDataType.saftCurrency
            .Attributes(ISAFFieldAttributeEnum.isafTransaction) = True
        End With
        'set object field to collection
        oFields.Add(oField)

        'segment EnPersonAmountTaxFreeBase
        oField = oFields.newField
        'Set object field properties...
        With oField
            .name = "TAXFREEAMOUNTBASE"
            .FType = SAFDataType.saftCurrency
            .Attributes(ISAFFieldAttributeEnum.isafTransaction) = True
        End With
        'set object field to collection
        oFields.Add(oField)

        'segment EnPersonTaxFreeAmountRef
        oField = oFields.newField
        'Set object field properties...
        With oField
            .name = "TAXFREEAMOUNTREF"
            .FType = SAFDataType.saftCurrency
            .Attributes(ISAFFieldAttributeEnum.isafTransaction) = True
        End With
        'set object field to collection
        oFields.Add(oField)

        'M-1
        'IDWQList(WQList)
        oField = oFields.newField
        'Set object field properties...
        With oField
            ' The link ID columns from here on are foreign keys flagged no-update. Only those with
            ' IndexType 1 are listed as secondary indexes in isafClusteredEmpty. IDWQLIST,
            ' IDWQREPORT, the register columns, IDSAFUSER, IDDRSTORE, IDWORKER, IDWRINCOME and
            ' IDWROECD are not listed.
            .name = "IDWQLIST"
            .FType = SAFDataType.saftInt
            .Attributes(ISAFFieldAttributeEnum.isafNoUpdate) = True
            .Attributes(ISAFFieldAttributeEnum.isafForeignKey) = True
        End With
        'set object field to collection
        oFields.Add(oField)

        'M-1
        'IDWQReport(WQReport)
        oField = oFields.newField
        'Set object field properties...
        With oField
            ' IDWQREPORT has no IndexType, yet it is the "Clustered" column named in
            ' isafClusteredEmpty.
            .name = "IDWQREPORT"
            .FType = SAFDataType.saftInt
            .Attributes(ISAFFieldAttributeEnum.isafNoUpdate) = True
            .Attributes(ISAFFieldAttributeEnum.isafForeignKey) = True
        End With
        'set object field to collection
        oFields.Add(oField)

        'M-1
        'IDGAREgister1(GAREgister1)
        oField = oFields.newField
        'Set object field properties...
        With oField
            .name = "IDGAREGISTER1"
            .FType = SAFDataType.saftInt
            .Attributes(ISAFFieldAttributeEnum.isafNoUpdate) = True
            .Attributes(ISAFFieldAttributeEnum.isafForeignKey) = True
        End With
        'set object field to collection
        oFields.Add(oField)

        'M-1
        'IDGAREgister2(GAREgister2)
        oField = oFields.newField
        'Set object field properties...
        With oField
            .name = "IDGAREGISTER2"
            .FType = SAFDataType.saftInt
            .Attributes(ISAFFieldAttributeEnum.isafNoUpdate) = True
            .Attributes(ISAFFieldAttributeEnum.isafForeignKey) = True
        End With
        'set object field to collection
        oFields.Add(oField)

        'M-1
        'IDGAREgister3(GAREgister3)
        oField = oFields.newField
        'Set object field properties...
        With oField
            .name = "IDGAREGISTER3"
            .FType = SAFDataType.saftInt
            .Attributes(ISAFFieldAttributeEnum.isafNoUpdate) = True
            .Attributes(ISAFFieldAttributeEnum.isafForeignKey) = True
        End With
        'set object field to collection
        oFields.Add(oField)

        'M-1
        'IDGAREgister4(GAREgister4)
        oField = oFields.newField
        'Set object field properties...
        With oField
            .name = "IDGAREGISTER4"
            .FType = SAFDataType.saftInt
            .Attributes(ISAFFieldAttributeEnum.isafNoUpdate) = True
            .Attributes(ISAFFieldAttributeEnum.isafForeignKey) = True
        End With
        'set object field to collection
        oFields.Add(oField)

        'M-1
        'IDGAREgister5(GAREgister5)
        oField = oFields.newField
        'Set object field properties...
        With oField
            .name = "IDGAREGISTER5"
            .FType = SAFDataType.saftInt
            .Attributes(ISAFFieldAttributeEnum.isafNoUpdate) = True
            .Attributes(ISAFFieldAttributeEnum.isafForeignKey) = True
        End With
        'set object field to collection
        oFields.Add(oField)

        'M-1
        'IDGBREGISTER1(GBREGISTER1)
        oField = oFields.newField
        'Set object field properties...
        With oField
            .name = "IDGBREGISTER1"
            .FType = SAFDataType.saftInt
            .Attributes(ISAFFieldAttributeEnum.isafNoUpdate) = True
            .Attributes(ISAFFieldAttributeEnum.isafForeignKey) = True
        End With
        'set object field to collection
        oFields.Add(oField)

        'M-1
        'IDGBREGISTER2(GBREGISTER2)
        oField = oFields.newField
        'Set object field properties...
        With oField
            .name = "IDGBREGISTER2"
            .FType = SAFDataType.saftInt
            .Attributes(ISAFFieldAttributeEnum.isafNoUpdate) = True
            .Attributes(ISAFFieldAttributeEnum.isafForeignKey) = True
        End With
        'set object field to collection
        oFields.Add(oField)

        'M-1
        'IDGBREGISTER3(GBREGISTER3)
        oField = oFields.newField
        'Set object field properties...
        With oField
            .name = "IDGBREGISTER3"
            .FType = SAFDataType.saftInt
            .Attributes(ISAFFieldAttributeEnum.isafNoUpdate) = True
            .Attributes(ISAFFieldAttributeEnum.isafForeignKey) = True
        End With
        'set object field to collection
        oFields.Add(oField)

        'M-1
        'IDGBREGISTER4(GBREGISTER4)
        oField = oFields.newField
        'Set object field properties...
        With oField
            .name = "IDGBREGISTER4"
            .FType = SAFDataType.saftInt
            .Attributes(ISAFFieldAttributeEnum.isafNoUpdate) = True
            .Attributes(ISAFFieldAttributeEnum.isafForeignKey) = True
        End With
        'set object field to collection
        oFields.Add(oField)

        'M-1
        'IDGBREGISTER5(GBREGISTER5)
        oField = oFields.newField
        'Set object field properties...
        With oField
            .name = "IDGBREGISTER5"
            .FType = SAFDataType.saftInt
            .Attributes(ISAFFieldAttributeEnum.isafNoUpdate) = True
            .Attributes(ISAFFieldAttributeEnum.isafForeignKey) = True
        End With
        'set object field to collection
        oFields.Add(oField)

        'M-1
        'IDSAFUSER(SAFUSER)
        oField = oFields.newField
        'Set object field properties...
        With oField
            .name = "IDSAFUSER"
            .FType = SAFDataType.saftInt
            .Attributes(ISAFFieldAttributeEnum.isafNoUpdate) = True
            .Attributes(ISAFFieldAttributeEnum.isafForeignKey) = True
        End With
        'set object field to collection
        oFields.Add(oField)

        'M-1
        'IDWRPERSON(WRPERSON)
        oField = oFields.newField
        'Set object field properties...
        With oField
            .name = "IDWRPERSON"
            .FType = SAFDataType.saftInt
            .Attributes(ISAFFieldAttributeEnum.isafNoUpdate) = True
            .Attributes(ISAFFieldAttributeEnum.isafForeignKey) = True
            ' IndexType 1 here must stay matched with the I_WQReportRow_IDWRPERSON entry in
            ' isafClusteredEmpty. The same pairing holds for every IndexType 1 column below.
            .IndexType = 1
        End With
        'set object field to collection
        oFields.Add(oField)

        'M-1
        'IDWDocument(WDocument)
        oField = oFields.newField
        'Set object field properties...
        With oField
            .name = "IDWDOCUMENT"
            .FType = SAFDataType.saftInt
            .Attributes(ISAFFieldAttributeEnum.isafNoUpdate) = True
            .Attributes(ISAFFieldAttributeEnum.isafForeignKey) = True
            .IndexType = 1
        End With
        'set object field to collection
        oFields.Add(oField)

        'M-1
        'IDGRArticle(GRArticle)
        oField = oFields.newField
        'Set object field properties...
        With oField
            .name = "IDGRARTICLE"
            .FType = SAFDataType.saftInt
            .Attributes(ISAFFieldAttributeEnum.isafNoUpdate) = True
            .Attributes(ISAFFieldAttributeEnum.isafForeignKey) = True
            .IndexType = 1
        End With
        'set object field to collection
        oFields.Add(oField)

        'M-1
        'IDDRStore(DRStore)
        oField = oFields.newField
        'Set object field properties...
        With oField
            .name = "IDDRSTORE"
            .FType = SAFDataType.saftInt
            .Attributes(ISAFFieldAttributeEnum.isafNoUpdate) = True
            .Attributes(ISAFFieldAttributeEnum.isafForeignKey) = True
        End With
        'set object field to collection
        oFields.Add(oField)

        'M-1
        'IDGRDepartment(GRDepartment)
        oField = oFields.newField
        'Set object field properties...
        With oField
            .name = "IDGRDEPARTMENT"
            .FType = SAFDataType.saftInt
            .Attributes(ISAFFieldAttributeEnum.isafNoUpdate) = True
            .Attributes(ISAFFieldAttributeEnum.isafForeignKey) = True
            .IndexType = 1
        End With
        'set object field to collection
        oFields.Add(oField)

        'M-1
        'IDGRProject(GRProject)
        oField = oFields.newField
        'Set object field properties...
        With oField
            .name = "IDGRPROJECT"
            .FType = SAFDataType.saftInt
            .Attributes(ISAFFieldAttributeEnum.isafNoUpdate) = True
            .Attributes(ISAFFieldAttributeEnum.isafForeignKey) = True
            .IndexType = 1
        End With
        'set object field to collection
        oFields.Add(oField)

        'M-1
        'IDGRCompany(GRCompany)
        oField = oFields.newField
        'Set object field properties...
        With oField
            .name = "IDGRCOMPANY"
            .FType = SAFDataType.saftInt
            .Attributes(ISAFFieldAttributeEnum.isafNoUpdate) = True
            .Attributes(ISAFFieldAttributeEnum.isafForeignKey) = True
            .IndexType = 1
        End With
        'set object field to collection
        oFields.Add(oField)

        'M-1
        'IDBRAccount(BRAccount)
        oField = oFields.newField
        'Set object field properties...
        With oField
            .name = "IDBRACCOUNT"
            .FType = SAFDataType.saftInt
            .Attributes(ISAFFieldAttributeEnum.isafNoUpdate) = True
            .Attributes(ISAFFieldAttributeEnum.isafForeignKey) = True
            .IndexType = 1
        End With
        'set object field to collection
        oFields.Add(oField)

        'M-1
        'IDWorker(EREmployee)
        oField = oFields.newField
        'Set object field properties...
        With oField
            ' IDWORKER points to an EREMPLOYEE row, not to a table named after the column.
            .name = "IDWORKER"
            .FType = SAFDataType.saftInt
            .Attributes(ISAFFieldAttributeEnum.isafNoUpdate) = True
            .Attributes(ISAFFieldAttributeEnum.isafForeignKey) = True
        End With
        'set object field to collection
        oFields.Add(oField)

        'M-1
        'IDInterimAccount(BRAccount)
        oField = oFields.newField
        'Set object field properties...
        With oField
            ' IDINTERIMACCOUNT and IDEXPENSEACCOUNT both point to BRACCOUNT rows, alongside
            ' IDBRACCOUNT.
            .name = "IDINTERIMACCOUNT"
            .FType = SAFDataType.saftInt
            .Attributes(ISAFFieldAttributeEnum.isafNoUpdate) = True
            .Attributes(ISAFFieldAttributeEnum.isafForeignKey) = True
            .IndexType = 1
        End With
        'set object field to collection
        oFields.Add(oField)

        'M-1
        'IDExpenseAccount(BRAccount)
        oField = oFields.newField
        'Set object field properties...
        With oField
            .name = "IDEXPENSEACCOUNT"
            .FType = SAFDataType.saftInt
            .Attributes(ISAFFieldAttributeEnum.isafNoUpdate) = True
            .Attributes(ISAFFieldAttributeEnum.isafForeignKey) = True
            .IndexType = 1
        End With
        'set object field to collection
        oFields.Add(oField)

        'M-1
        'IDWRPayAccount(WRPayAccount)
        oField = oFields.newField
        'Set object field properties...
        With oField
            .name = "IDWRPAYACCOUNT"
            .FType = SAFDataType.saftInt
            .Attributes(ISAFFieldAttributeEnum.isafNoUpdate) = True
            .Attributes(ISAFFieldAttributeEnum.isafForeignKey) = True
            .IndexType = 1
        End With
        'set object field to collection
        oFields.Add(oField)

        'M-1
        'IDWRPayHoldBack(WRPayHoldBack)
        oField = oFields.newField
        'Set object field properties...
        With oField
            .name = "IDWRPAYHOLDBACK"
            .FType = SAFDataType.saftInt
            .Attributes(ISAFFieldAttributeEnum.isafNoUpdate) = True
            .Attributes(ISAFFieldAttributeEnum.isafForeignKey) = True
            .IndexType = 1
        End With
        'set object field to collection
        oFields.Add(oField)

        'M-1
        'IDWRIncome(WRIncome)
        oField = oFields.newField
        'Set object field properties...
        With oField
            .name = "IDWRINCOME"
            .FType = SAFDataType.saftInt
            .Attributes(ISAFFieldAttributeEnum.isafNoUpdate) = True
            .Attributes(ISAFFieldAttributeEnum.isafForeignKey) = True
        End With
        'set object field to collection
        oFields.Add(oField)

        'M-1
        'IDWROECD(WROECD)
        oField = oFields.newField
        'Set object field properties...
        With oField
            .name = "IDWROECD"
            .FType = SAFDataType.saftInt
            .Attributes(ISAFFieldAttributeEnum.isafNoUpdate) = True
            .Attributes(ISAFFieldAttributeEnum.isafForeignKey) = True
        End With
        'set object field to collection
        oFields.Add(oField)

        'collection list fields
        'WQList(WQList)
        oField = oFields.newField
        'Set object field properties...
        With oField
            ' Object fields resolve a linked record on read (liaGet). LinkQuery "ID=<?>" with
            ' LinkProperty ID = IDWQLIST pairs the linked object's ID with this row's IDWQLIST
            ' column. Each object field below follows this pattern with its own ID column.
            .name = "WQLIST"
            .FType = SAFDataType.saftObject
            .LinkObject = "WQLIST"
            .LinkAttributes = LinkAttributeEnum.liaGet
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .name = "ID"
                .Value = "IDWQLIST"
            End With
        End With
        'set object field to collection
        oFields.Add(oField)

        'WQReport(WQReport)
        oField = oFields.newField
        'Set object field properties...
        With oField
            .name = "WQREPORT"
            .FType = SAFDataType.saftObject
            .LinkObject = "WQREPORT"
            .LinkAttributes = LinkAttributeEnum.liaGet
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .name = "ID"
                .Value = "IDWQREPORT"
            End With
        End With
        'set object field to collection
        oFields.Add(oField)

        'GAREgister1(GAREgister1)
        oField = oFields.newField
        'Set object field properties...
        With oField
            .name = "GAREGISTER1"
            .FType = SAFDataType.saftObject
            .LinkObject = "GAREGISTER1"
            .LinkAttributes = LinkAttributeEnum.liaGet
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .name = "ID"
                .Value = "IDGAREGISTER1"
            End With
        End With
        'set object field to collection
        oFields.Add(oField)

        'GAREgister2(GAREgister2)
        oField = oFields.newField
        'Set object field properties...
        With oField
            .name = "GAREGISTER2"
            .FType = SAFDataType.saftObject
            .LinkObject = "GAREGISTER2"
            .LinkAttributes = LinkAttributeEnum.liaGet
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .name = "ID"
                .Value = "IDGAREGISTER2"
            End With
        End With
        'set object field to collection
        oFields.Add(oField)

        'GAREgister3(GAREgister3)
        oField = oFields.newField
        'Set object field properties...
        With oField
            .name = "GAREGISTER3"
            .FType = SAFDataType.saftObject
            .LinkObject = "GAREGISTER3"
            .LinkAttributes = LinkAttributeEnum.liaGet
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .name = "ID"
                .Value = "IDGAREGISTER3"
            End With
        End With
        'set object field to collection
        oFields.Add(oField)

        'GAREgister4(GAREgister4)
        oField = oFields.newField
        'Set object field properties...
        With oField
            .name = "GAREGISTER4"
            .FType = SAFDataType.saftObject
            .LinkObject = "GAREGISTER4"
            .LinkAttributes = LinkAttributeEnum.liaGet
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .name = "ID"
                .Value = "IDGAREGISTER4"
            End With
        End With
        'set object field to collection
        oFields.Add(oField)

        'GAREgister5(GAREgister5)
        oField = oFields.newField
        'Set object field properties...
        With oField
            .name = "GAREGISTER5"
            .FType = SAFDataType.saftObject
            .LinkObject = "GAREGISTER5"
            .LinkAttributes = LinkAttributeEnum.liaGet
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .name = "ID"
                .Value = "IDGAREGISTER5"
            End With
        End With
        'set object field to collection
        oFields.Add(oField)

        'GBREgister1(GBREgister1)
        oField = oFields.newField
        'Set object field properties...
        With oField
            .name = "GBREGISTER1"
            .FType = SAFDataType.saftObject
            .LinkObject = "GBREGISTER1"
            .LinkAttributes = LinkAttributeEnum.liaGet
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .name = "ID"
                .Value = "IDGBREGISTER1"
            End With
        End With
        'set object field to collection
        oFields.Add(oField)

        'GBREgister2(GBREgister2)
        oField = oFields.newField
        'Set object field properties...
        With oField
            .name = "GBREGISTER2"
            .FType = SAFDataType.saftObject
            .LinkObject = "GBREGISTER2"
            .LinkAttributes = LinkAttributeEnum.liaGet
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .name = "ID"
                .Value = "IDGBREGISTER2"
            End With
        End With
        'set object field to collection
        oFields.Add(oField)

        'GBREgister3(GBREgister3)
        oField = oFields.newField
        'Set object field properties...
        With oField
            .name = "GBREGISTER3"
            .FType = SAFDataType.saftObject
            .LinkObject = "GBREGISTER3"
            .LinkAttributes = LinkAttributeEnum.liaGet
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .name = "ID"
                .Value = "IDGBREGISTER3"
            End With
        End With
        'set object field to collection
        oFields.Add(oField)

        'GBREgister4(GBREgister4)
        oField = oFields.newField
        'Set object field properties...
        With oField
            .name = "GBREGISTER4"
            .FType = SAFDataType.saftObject
            .LinkObject = "GBREGISTER4"
            .LinkAttributes = LinkAttributeEnum.liaGet
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .name = "ID"
                .Value = "IDGBREGISTER4"
            End With
        End With
        'set object field to collection
        oFields.Add(oField)

        'GBREgister5(GBREgister5)
        oField = oFields.newField
        'Set object field properties...
        With oField
            .name = "GBREGISTER5"
            .FType = SAFDataType.saftObject
            .LinkObject = "GBREGISTER5"
            .LinkAttributes = LinkAttributeEnum.liaGet
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .name = "ID"
                .Value = "IDGBREGISTER5"
            End With
        End With
        'set object field to collection
        oFields.Add(oField)

        'SAFUser(SAFUser)
        oField = oFields.newField
        'Set object field properties...
        With oField
            .name = "SAFUSER"
            .FType = SAFDataType.saftObject
            .LinkObject = "SAFUSER"
            .LinkAttributes = LinkAttributeEnum.liaGet
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .name = "ID"
                .Value = "IDSAFUSER"
            End With
        End With
        'set object field to collection
        oFields.Add(oField)

        'WRPerson(WRPerson)
        oField = oFields.newField
        'Set object field properties...
        With oField
            .name = "WRPERSON"
            .FType = SAFDataType.saftObject
            .LinkObject = "WRPERSON"
            .LinkAttributes = LinkAttributeEnum.liaGet
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .name = "ID"
                .Value = "IDWRPERSON"
            End With
        End With
        'set object field to collection
        oFields.Add(oField)

        'WDocument(WDocument)
        oField = oFields.newField
        'Set object field properties...
        With oField
            ' Unlike the other links, WDOCUMENT is matched on IDREF, not ID, so IDWDOCUMENT holds
            ' the document's IDREF value.
            .name = "WDOCUMENT"
            .FType = SAFDataType.saftObject
            .LinkObject = "WDOCUMENT"
            .LinkAttributes = LinkAttributeEnum.liaGet
            .LinkQuery = "IDREF=<?>"
            With .LinkProperty
                .name = "IDREF"
                .Value = "IDWDOCUMENT"
            End With
        End With
        'set object field to collection
        oFields.Add(oField)

        'GRArticle(GRArticle)
        oField = oFields.newField
        'Set object field properties...
        With oField
            .name = "GRARTICLE"
            .FType = SAFDataType.saftObject
            .LinkObject = "GRARTICLE"
            .LinkAttributes = LinkAttributeEnum.liaGet
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .name = "ID"
                .Value = "IDGRARTICLE"
            End With
        End With
        'set object field to collection
        oFields.Add(oField)

        'DRStore(DRStore)
        oField = oFields.newField
        'Set object field properties...
        With oField
            .name = "DRSTORE"
            .FType = SAFDataType.saftObject
            .LinkObject = "DRSTORE"
            .LinkAttributes = LinkAttributeEnum.liaGet
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .name = "ID"
                .Value = "IDDRSTORE"
            End With
        End With
        'set object field to collection
        oFields.Add(oField)

        'GRDepartment(GRDepartment)
        oField = oFields.newField
        'Set object field properties...
        With oField
            .name = "GRDEPARTMENT"
            .FType = SAFDataType.saftObject
            .LinkObject = "GRDEPARTMENT"
            .LinkAttributes = LinkAttributeEnum.liaGet
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .name = "ID"
                .Value = "IDGRDEPARTMENT"
            End With
        End With
        'set object field to collection
        oFields.Add(oField)

        'GRProject(GRProject)
        oField = oFields.newField
        'Set object field properties...
        With oField
            .name = "GRPROJECT"
            .FType = SAFDataType.saftObject
            .LinkObject = "GRPROJECT"
            .LinkAttributes = LinkAttributeEnum.liaGet
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .name = "ID"
                .Value = "IDGRPROJECT"
            End With
        End With
        'set object field to collection
        oFields.Add(oField)

        'GRCompany(GRCompany)
        oField = oFields.newField
        'Set object field properties...
        With oField
            .name = "GRCOMPANY"
            .FType = SAFDataType.saftObject
            .LinkObject = "GRCOMPANY"
            .LinkAttributes = LinkAttributeEnum.liaGet
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .name = "ID"
                .Value = "IDGRCOMPANY"
            End With
        End With
        'set object field to collection
        oFields.Add(oField)

        'BRAccount(BRAccount)
        oField = oFields.newField
        'Set object field properties...
        With oField
            .name = "BRACCOUNT"
            .FType = SAFDataType.saftObject
            .LinkObject = "BRACCOUNT"
            .LinkAttributes = LinkAttributeEnum.liaGet
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .name = "ID"
                .Value = "IDBRACCOUNT"
            End With
        End With
        'set object field to collection
        oFields.Add(oField)

        'Worker(EREmployee)
        oField = oFields.newField
        'Set object field properties...
        With oField
            ' The field name and the linked object differ here: WORKER reads an EREMPLOYEE record
            ' through IDWORKER.
            .name = "WORKER"
            .FType = SAFDataType.saftObject
            .LinkObject = "EREMPLOYEE"
            .LinkAttributes = LinkAttributeEnum.liaGet
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .name = "ID"
                .Value = "IDWORKER"
            End With
        End With
        'set object field to collection
        oFields.Add(oField)

        'InterimAccount(BRAccount)
        oField = oFields.newField
        'Set object field properties...
        With oField
            ' INTERIMACCOUNT and EXPENSEACCOUNT are further BRACCOUNT links, each through its own
            ' ID column. Keep the Value names distinct, or two fields would point at the same
            ' column.
            .name = "INTERIMACCOUNT"
            .FType = SAFDataType.saftObject
            .LinkObject = "BRACCOUNT"
            .LinkAttributes = LinkAttributeEnum.liaGet
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .name = "ID"
                .Value = "IDINTERIMACCOUNT"
            End With
        End With
        'set object field to collection
        oFields.Add(oField)

        'ExpenseAccount(BRAccount)
        oField = oFields.newField
        'Set object field properties...
        With oField
            .name = "EXPENSEACCOUNT"
            .FType = SAFDataType.saftObject
            .LinkObject = "BRACCOUNT"
            .LinkAttributes = LinkAttributeEnum.liaGet
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .name = "ID"
                .Value = "IDEXPENSEACCOUNT"
            End With
        End With
        'set object field to collection
        oFields.Add(oField)

        'WRPayAccount(WRPayAccount)
        oField = oFields.newField
        'Set object field properties...
        With oField
            .name = "WRPAYACCOUNT"
            .FType = SAFDataType.saftObject
            .LinkObject = "WRPAYACCOUNT"
            .LinkAttributes = LinkAttributeEnum.liaGet
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .name = "ID"
                .Value = "IDWRPAYACCOUNT"
            End With
        End With
        'set object field to collection
        oFields.Add(oField)

        'WRPayHoldBack(WRPayHoldBack)
        oField = oFields.newField
        'Set object field properties...
        With oField
            .name = "WRPAYHOLDBACK"
            .FType = SAFDataType.saftObject
            .LinkObject = "WRPAYHOLDBACK"
            .LinkAttributes = LinkAttributeEnum.liaGet
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .name = "ID"
                .Value = "IDWRPAYHOLDBACK"
            End With
        End With
        'set object field to collection
        oFields.Add(oField)

        'WRIncome(WRIncome)
        oField = oFields.newField
        'Set object field properties...
        With oField
            .name = "WRINCOME"
            .FType = SAFDataType.saftObject
            .LinkObject = "WRINCOME"
            .LinkAttributes = LinkAttributeEnum.liaGet
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .name = "ID"
                .Value = "IDWRINCOME"
            End With
        End With
        'set object field to collection
        oFields.Add(oField)

        'WROECD(WROECD)
        oField = oFields.newField
        'Set object field properties...
        With oField
            .name = "WROECD"
            .FType = SAFDataType.saftObject
            .LinkObject = "WROECD"
            .LinkAttributes = LinkAttributeEnum.liaGet
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .name = "ID"
                .Value = "IDWROECD"
            End With
        End With
        'set object field to collection
        oFields.Add(oField)

        ' The base query reads every column of WQREPORTROW. It is set last, once the field list is
        ' complete.
        mData.Query = "SELECT * FROM " & "WQREPORTROW"
    End Sub

    Private ReadOnly Property ISAFObject_SAFType() As String Implements ISAFObject.SAFType
        Get
            ' Type name reported through ISAFObject. It differs from the ProgId
            ' "WQReportRow_NET.WQReportRow".
            ISAFObject_SAFType = "WQReportRow"
        End Get
    End Property

    Private Function ISAFObject_Init() As Boolean Implements ISAFObject.Init
        ISAFObject_Init = mData.Init
    End Function

    Private Function ISAFObject_AddNew() As Boolean Implements ISAFObject.AddNew
        'add new object to database or collection
        Dim ret As Boolean
        ' The result comes from the engine unchanged; no column defaults are filled in here.
        ret = mData.AddNew

        Return ret
    End Function

    Private Function ISAFObject_Update() As Boolean Implements ISAFObject.Update
        'update object in database or collection
        ISAFObject_Update = mData.Update

        Return ISAFObject_Update
    End Function

    Private Function ISAFObject_CancelUpdate() As Boolean Implements ISAFObject.CancelUpdate
        ISAFObject_CancelUpdate = mData.CancelUpdate
    End Function

    Private Function ISAFObject_Delete() As Boolean Implements ISAFObject.Delete
        'delete object from database or collection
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
    ''' Defaults are member query on, not deep, not local, and all three are passed through as
    ''' given.
    ''' </summary>
    Private Function ISAFObject_Requery(Optional ByVal memberQuery As Boolean = True, Optional ByVal deep As Boolean = False, Optional ByVal localQuery As Boolean = False) As Boolean Implements ISAFObject.Requery
        'requery object in database or collection
        ISAFObject_Requery = mData.Requery(memberQuery, deep, localQuery)
    End Function

    Private Function ISAFObject_Find(ByVal vFind As String, Optional ByVal direction As SAFFindDirectionEnum = SAFFindDirectionEnum.safFindDown) As Boolean Implements ISAFObject.Find
        ISAFObject_Find = mData.Find(vFind, direction)
    End Function

    Private Function ISAFObject_ChangeStructure(ByVal newFields As ISAFFields) As Boolean Implements ISAFObject.ChangeStructure
        Return mData.ChangeStructure(newFields)
    End Function

    Private ReadOnly Property ISAFObject_LinkProperty() As ISAFProperty Implements ISAFObject.LinkProperty
        Get
            Return mData.LinkProperty
        End Get
    End Property

    ''' <summary>
    ''' rows defaults to -1 and includeBookmarks to True, and both are passed to the engine
    ''' unchanged.
    ''' </summary>
    Private Function ISAFObject_GetRows(Optional ByVal rows As Integer = -1, Optional ByVal start As Object = Nothing, Optional ByVal fields As Object = Nothing, Optional ByVal includeBookmarks As Boolean = True) As Object Implements ISAFObject.GetRows
        Return mData.GetRows(rows, start, fields, includeBookmarks)
    End Function

    Private ReadOnly Property ISAFObject_Fields() As Mellaria.SAF.SAFTypeLibNET.ISAFFields Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Fields
        Get
            ISAFObject_Fields = mData.Fields
        End Get
    End Property

    ''' <summary>
    ''' Routes through the Field setter so let_Field and Field assignment follow the same rules,
    ''' including dotted names.
    ''' </summary>
    Private Sub ISAFObject_let_Field(ByVal pIndex As String, ByVal pValue As Object) Implements ISAFObject.let_Field
        ISAFObject_Field(pIndex) = pValue
    End Sub

    Private Property ISAFObject_Field(ByVal pIndex As String) As Object Implements ISAFObject.Field
        Get
            Return mData.Field(pIndex)
        End Get
        Set(ByVal value As Object)
            ' Object references other than strings are assigned through the Field property setter,
            ' and everything else goes through let_Field. This check runs first, so an object
            ' value with a dotted name is passed to the engine whole, not split.
            If IsReference(value) AndAlso Not TypeOf value Is String Then
                mData.Field(pIndex) = value
            ElseIf InStr(1, pIndex, ".", vbBinaryCompare) > 0 Then
                ' For a dotted name "LINK.FIELD", the row is first switched to transaction mode,
                ' then the value is written on the linked object. The part before the first dot
                ' must name an object field declared in InitFields, such as WRPERSON.
                mData.let_Attributes(ISAFObjectAttributeEnum.isafTransaction, True)
                Dim dotLocation As Integer
                ' InStr is 1-based. For "WRPERSON.NAME" the dot is at 9, so Left(pIndex, 8) gives
                ' "WRPERSON" and Mid(pIndex, 10) gives "NAME". Only the first dot splits, so
                ' "A.B.C" passes "B.C" to the object in field A.
                dotLocation = InStr(1, pIndex, ".", vbBinaryCompare)
                Dim link As ISAFObject
                link = mData.Field(Left(pIndex, dotLocation - 1))
                link.Field(Mid(pIndex, dotLocation + 1)) = value
            Else
                mData.let_Field(pIndex, value)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Sort order is held by the engine; this wrapper stores nothing.
    ''' </summary>
    Private Property ISAFObject_Order() As String Implements ISAFObject.Order
        Get
            'order object in database or collection
            ISAFObject_Order = mData.Order
        End Get
        Set(ByVal value As String)
            'order object in database or collection
            mData.Order = value
        End Set
    End Property

    Private Property ISAFObject_Filter() As String Implements ISAFObject.Filter
        Get
            'filter object in database or collection
            ISAFObject_Filter = mData.Filter
        End Get
        Set(ByVal value As String)
            'filter object in database or collection
            mData.Filter = value
        End Set
    End Property

    ''' <summary>
    ''' Setting this replaces the base query set at the end of InitFields.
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
            ISAFObject_EOF = mData.EOF
        End Get
    End Property

    Private ReadOnly Property ISAFObject_IsValid() As Boolean Implements ISAFObject.IsValid
        Get
            Dim valid As Boolean

            ' Validation is done by the engine; this wrapper adds no checks of its own.
            valid = mData.IsValid

            If Not valid Then
                ' The engine's message is copied only on failure, so a later successful check
                ' leaves the previous message in place.
                mErrorDescription = mData.Attributes(ISAFObjectAttributeEnum.isafErrorDescription)
                ISAFObject_IsValid = False
            ElseIf mData.EOF Then
                ' A valid row reports True whether or not the cursor is past the last record.
                ISAFObject_IsValid = True
            Else
                ISAFObject_IsValid = valid
            End If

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
    ''' Routes through the Attributes setter so both entry points behave the same.
    ''' </summary>
    Private Sub ISAFObject_let_Attributes(ByVal pIndex As ISAFObjectAttributeEnum, ByVal pValue As Object) Implements ISAFObject.let_Attributes
        ISAFObject_Attributes(pIndex) = pValue
    End Sub

    Private Property ISAFObject_Attributes(ByVal index As ISAFObjectAttributeEnum) As Object Implements ISAFObject.Attributes
        Get
            Select Case index
                ' Describes this table's indexes: clustered on IDWQReport, primary on ID, and one
                ' single-column index per field with IndexType 1. Each index is named
                ' I_WQReportRow_ plus the column, with the column under Field_1. Keep this list
                ' and the IndexType values in InitFields in step.
                Case ISAFObjectAttributeEnum.isafClusteredEmpty
                    Dim params As ISAFParams
                    ' A new params object is built on every read, so each caller gets its own.
                    ' This needs SAFConnect to have been set.
                    params = mSAFConnect.Parent.newISAFParams()
                    SAFServFunctions.ParamsValue(params, New String() {"Clustered"}) = "IDWQReport"
                    SAFServFunctions.ParamsValue(params, New String() {"Primary"}) = "ID"
                    SAFServFunctions.ParamsValue(params, New String() {"I_WQReportRow_IDWRPERSON", "Field_1"}) = "IDWRPERSON"
                    SAFServFunctions.ParamsValue(params, New String() {"I_WQReportRow_IDWDOCUMENT", "Field_1"}) = "IDWDOCUMENT"
                    SAFServFunctions.ParamsValue(params, New String() {"I_WQReportRow_IDGRARTICLE", "Field_1"}) = "IDGRARTICLE"
                    SAFServFunctions.ParamsValue(params, New String() {"I_WQReportRow_IDGRDEPARTMENT", "Field_1"}) = "IDGRDEPARTMENT"
                    SAFServFunctions.ParamsValue(params, New String() {"I_WQReportRow_IDGRPROJECT", "Field_1"}) = "IDGRPROJECT"
                    SAFServFunctions.ParamsValue(params, New String() {"I_WQReportRow_IDGRCOMPANY", "Field_1"}) = "IDGRCOMPANY"
                    SAFServFunctions.ParamsValue(params, New String() {"I_WQReportRow_IDBRACCOUNT", "Field_1"}) = "IDBRACCOUNT"
                    SAFServFunctions.ParamsValue(params, New String() {"I_WQReportRow_IDINTERIMACCOUNT", "Field_1"}) = "IDINTERIMACCOUNT"
                    SAFServFunctions.ParamsValue(params, New String() {"I_WQReportRow_IDEXPENSEACCOUNT", "Field_1"}) = "IDEXPENSEACCOUNT"
                    SAFServFunctions.ParamsValue(params, New String() {"I_WQReportRow_IDWRPAYACCOUNT", "Field_1"}) = "IDWRPAYACCOUNT"
                    SAFServFunctions.ParamsValue(params, New String() {"I_WQReportRow_IDWRPAYHOLDBACK", "Field_1"}) = "IDWRPAYHOLDBACK"
                    Return params
                Case ISAFObjectAttributeEnum.isafErrorDescription
                    ' Returns the text kept by IsValid, not the engine's current error attribute.
                    Return mErrorDescription
                ' isafModified and isafShared are always reported False here, whatever the engine
                ' holds.
                Case ISAFObjectAttributeEnum.isafModified
                    Return False
                Case ISAFObjectAttributeEnum.isafShared
                    Return False
                Case Else
                    ' Every other attribute is read straight from the engine.
                    Return mData.Attributes(index)
            End Select
        End Get
        Set(ByVal value As Object)
            ' Same split as the Field setter: object references other than strings use the
            ' property setter, and other values use let_Attributes. Every attribute is written to
            ' the engine, including those whose reads are answered locally above.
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

    Private Property ISAFObject_SAFConnect() As ISAFConnect Implements ISAFObject.SAFConnect
        Get
            Return mSAFConnect
        End Get
        Set(ByVal vNewValue As ISAFConnect)
            ' The engine is created only on the first assignment. Later assignments replace
            ' mSAFConnect, which Execute and isafClusteredEmpty use, while mData keeps the
            ' connection it was given first.
            mSAFConnect = vNewValue
            If mData Is Nothing Then
                ' The first value must not be Nothing, or this call fails and mData stays Nothing.
                mData = mSAFConnect.GetISAFObjectImpl()
                ' Parent and SAFConnect are given to the engine before InitFields, which reads
                ' mData.Fields.
                mData.Parent = Me
                mData.SAFConnect = mSAFConnect

                InitFields()

            End If
        End Set
    End Property

    Private Property ISAFObject_Parent() As ISAFObject Implements ISAFObject.Parent
        Get
            Return mParent
        End Get
        Set(ByVal Value As ISAFObject)
            ' Stored only here and not passed to mData, whose Parent stays this object.
            mParent = Value
        End Set
    End Property
End Class
