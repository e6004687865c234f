' Wraps a generic SAF data object behind the ISAFObject COM interface and gives it the record
' layout named WRTSD_15. That layout has an ID key, a flags field, a block of protected currency
' and count fields, month and year numbers, and ten set fields that link to child objects through
' IDWRTSD_15. Nothing works until SAFConnect is assigned: that setter gets the underlying
' implementation from the connection, points its Parent back at this wrapper and runs InitFields,
' and almost every other member then forwards to it. The wrapper adds its own behaviour only in a
' few places: Execute creates a parameter collection when none is given, Field routes dotted names
' into linked objects, IsValid keeps the base object's error text, and Attributes answers several
' indexes itself. The field declarations, the index attribute and the link list repeat the same
' names and must be changed together.
Imports System.Runtime.InteropServices
Imports Mellaria.SAF
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.ServFunctions


''' <summary>
''' ClassInterfaceType.None together with ComDefaultInterface means COM clients see only ISAFObject,
''' and the ProgId is the name they create the object by. Because every member below is Private,
''' .NET callers can also reach them only through an ISAFObject reference.
''' </summary>
<ComVisible(True), ComDefaultInterface(GetType(SAFTypeLibNET.ISAFObject))>
<ClassInterface(ClassInterfaceType.None)>
<ProgId("WRTSD_15_NET.WRTSD_15")>
Public Class WRTSD_15
    Implements SAFTypeLibNET.ISAFObject


    '  - Base Class reference
    Private mSAFConnect As SAFTypeLibNET.ISAFConnect
    ''' <summary>
    ''' The underlying generic object that stores the fields and records. It is Nothing until
    ''' SAFConnect is first assigned, so every member that dereferences it fails before then.
    ''' </summary>
    Private mData As SAFTypeLibNET.ISAFObject
    ''' <summary>
    ''' The owner of this wrapper as set by callers. It is kept apart from mData's own Parent, which
    ''' SAFConnect points at this wrapper instead.
    ''' </summary>
    Private mParent As SAFTypeLibNET.ISAFObject
    '  - For error descriptions
    Private mErrorDescription As String = ""

    ''' <summary>
    ''' Creates a parameter collection when the caller passes none, then hands every command name to
    ''' the base object. pID is used only when params is Nothing and pID is nonzero: it is stored in
    ''' the new collection under "ID" with the second key "1". So Execute("X", , 42) reaches the
    ''' base with a fresh collection holding 42, and the base always receives 0 as its third
    ''' argument.
    ''' </summary>
    Private Function Execute(ByVal name As String, _
           Optional ByRef params As SAFParamsTypeLib.ISAFParams = Nothing, _
           Optional ByVal pID As Integer = 0) As Object Implements SAFTypeLibNET.ISAFObject.Execute
        ' Because params is ByRef, a caller that passed a variable holding Nothing gets the
        ' created collection back in that variable. This step dereferences mSAFConnect, so
        ' SAFConnect must have been set first.
        If params Is Nothing Then
            params = mSAFConnect.Parent.newISAFParams
            If pID <> 0 Then
                ' Only a collection created here gets the ID; a collection supplied by the caller
                ' is passed on with whatever it already holds.
                ParamsValue(params, "ID", "1") = pID
            End If
        End If
        '
        '-- Pass control to base object to ensure standard behaviour.
        '
        Select Case name
            ' No name is matched here, so every name, known or not, falls through to the base call
            ' below.
            Case Else
        End Select
        ' Whatever the base object returns, of any type, is returned unchanged.
        Execute = mData.Execute(name, params, 0)
    End Function

    ' -----------------------------------------------------------------------
    ' Initialize fields
    ' -----------------------------------------------------------------------

    Private Sub InitFields()
        ' Builds the record layout on the base object. It empties the field list, creates each
        ' field from the list's own newField factory, sets its name, type and attributes, adds it,
        ' and finally sets the base query. Field order is the order of the Add calls. The only
        ' caller shown is the SAFConnect setter, which runs this once, when mData is first
        ' created.
        Dim newField As ISAFField
        With mData.Fields
            ' Clearing first makes the layout exactly the one declared below, whatever the freshly
            ' obtained base object held.
            .Clear()
            ' - Field declarations. 

            newField = .newField
            With newField
                .Name = "ID"
                .FType = SAFDataType.SAFLongType
                ' ID is both the primary key and a system field. It is also the value every set
                ' field below pairs with the child column IDWRTSD_15.
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldAttributePrimaryKey) = True
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldAttributeSystemField) = True
                ' This is an ascending index on ID; the Clustered and Primary entries of the index
                ' attribute (Attributes 55) also name ID.
                .IndexType = SAFTypeLibNET.IndexTypeEnum.SAFIndexTypeAscending
            End With
            .Add(newField)

            newField = .newField
            With newField
                ' SYS_FLAGS is a system field like ID, but unlike the data fields that follow it
                ' is not marked protected.
                .Name = "SYS_FLAGS"
                .FType = SAFDataType.SAFIntegerType
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldAttributeSystemField) = True
            End With
            .Add(newField)

            newField = .newField
            With newField
                ' From here to YEARNUM every data field is marked protected. Most are currency;
                ' the exceptions are the long C22210_TOOTAJATE_ARV, the string C3020_RIIKKOOD, and
                ' the integers MONTHNUM and YEARNUM.
                .Name = "C22200_KULUD_KOKKU"
                .FType = SAFDataType.SAFCurrencyType
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldAttributeFieldProtected) = True
            End With
            .Add(newField)

            newField = .newField
            With newField
                ' This is the only long among the data fields; the type decides what values the
                ' base object will hold for it.
                .Name = "C22210_TOOTAJATE_ARV"
                .FType = SAFDataType.SAFLongType
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldAttributeFieldProtected) = True
            End With
            .Add(newField)

            newField = .newField
            With newField
                .Name = "C3000_VKASUM"
                .FType = SAFDataType.SAFCurrencyType
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldAttributeFieldProtected) = True
            End With
            .Add(newField)

            newField = .newField
            With newField
                .Name = "C3010_MV"
                .FType = SAFDataType.SAFCurrencyType
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldAttributeFieldProtected) = True
            End With
            .Add(newField)

            newField = .newField
            With newField
                .Name = "C3020_RIIKKOOD"
                .FType = SAFDataType.SAFStringType
                ' Size limits this string to 2 characters, and it is the only field here given a
                ' size.
                .Size = 2
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldAttributeFieldProtected) = True
            End With
            .Add(newField)

            newField = .newField
            With newField
                .Name = "C3260_MVKASUMV"
                .FType = SAFDataType.SAFCurrencyType
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldAttributeFieldProtected) = True
            End With
            .Add(newField)

            newField = .newField
            With newField
                .Name = "C3272_KASUMMADAL"
                .FType = SAFDataType.SAFCurrencyType
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldAttributeFieldProtected) = True
            End With
            .Add(newField)

            newField = .newField
            With newField
                .Name = "C3273_KASUMTAVA"
                .FType = SAFDataType.SAFCurrencyType
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldAttributeFieldProtected) = True
            End With
            .Add(newField)

            newField = .newField
            With newField
                .Name = "C3290_MATMM"
                .FType = SAFDataType.SAFCurrencyType
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldAttributeFieldProtected) = True
            End With
            .Add(newField)

            newField = .newField
            With newField
                .Name = "C3310_VJAAK"
                .FType = SAFDataType.SAFCurrencyType
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldAttributeFieldProtected) = True
            End With
            .Add(newField)

            newField = .newField
            With newField
                .Name = "C3320_MJAAK"
                .FType = SAFDataType.SAFCurrencyType
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldAttributeFieldProtected) = True
            End With
            .Add(newField)

            newField = .newField
            With newField
                .Name = "C3333_TOODUDVARA"
                .FType = SAFDataType.SAFCurrencyType
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldAttributeFieldProtected) = True
            End With
            .Add(newField)

            newField = .newField
            With newField
                .Name = "C3810_ANTUDLAEN"
                .FType = SAFDataType.SAFCurrencyType
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldAttributeFieldProtected) = True
            End With
            .Add(newField)

            newField = .newField
            With newField
                .Name = "C3815_AYTULU"
                .FType = SAFDataType.SAFCurrencyType
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldAttributeFieldProtected) = True
            End With
            .Add(newField)

            newField = .newField
            With newField
                .Name = "C3900_KASUM"
                .FType = SAFDataType.SAFCurrencyType
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldAttributeFieldProtected) = True
            End With
            .Add(newField)

            newField = .newField
            With newField
                .Name = "C3910_MVKASUM"
                .FType = SAFDataType.SAFCurrencyType
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldAttributeFieldProtected) = True
            End With
            .Add(newField)

            newField = .newField
            With newField
                .Name = "C3920_KAHJUM"
                .FType = SAFDataType.SAFCurrencyType
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldAttributeFieldProtected) = True
            End With
            .Add(newField)

            newField = .newField
            With newField
                .Name = "C3965_EELMAASTATMVAHENDUS"
                .FType = SAFDataType.SAFCurrencyType
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldAttributeFieldProtected) = True
            End With
            .Add(newField)

            ' Visual Basic ignores case, so NewField, name and ftype are the same members the
            ' other blocks use.
            newField = .NewField
            With newField
                .name = "C4000_ELKULU"
                .ftype = SAFDataType.SAFCurrencyType
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldAttributeFieldProtected) = True
            End With
            .Add(newField)

            newField = .newField
            With newField
                .Name = "C4010_KIKULU"
                .FType = SAFDataType.SAFCurrencyType
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldAttributeFieldProtected) = True
            End With
            .Add(newField)

            newField = .newField
            With newField
                .Name = "C4020_LAKULU"
                .FType = SAFDataType.SAFCurrencyType
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldAttributeFieldProtected) = True
            End With
            .Add(newField)

            newField = .newField
            With newField
                .Name = "C4030_IS"
                .FType = SAFDataType.SAFCurrencyType
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldAttributeFieldProtected) = True
            End With
            .Add(newField)

            newField = .newField
            With newField
                .Name = "C4040_TS"
                .FType = SAFDataType.SAFCurrencyType
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldAttributeFieldProtected) = True
            End With
            .Add(newField)

            newField = .newField
            With newField
                .Name = "C4050_MV"
                .FType = SAFDataType.SAFCurrencyType
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldAttributeFieldProtected) = True
            End With
            .Add(newField)

            newField = .newField
            With newField
                .Name = "C4061_TURUINTR"
                .FType = SAFDataType.SAFCurrencyType
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldAttributeFieldProtected) = True
            End With
            .Add(newField)

            newField = .newField
            With newField
                .Name = "C4062_LAENINTR"
                .FType = SAFDataType.SAFCurrencyType
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldAttributeFieldProtected) = True
            End With
            .Add(newField)

            newField = .newField
            With newField
                .Name = "C4071_TH"
                .FType = SAFDataType.SAFCurrencyType
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldAttributeFieldProtected) = True
            End With
            .Add(newField)

            newField = .newField
            With newField
                .Name = "C4072_RH"
                .FType = SAFDataType.SAFCurrencyType
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldAttributeFieldProtected) = True
            End With
            .Add(newField)

            newField = .newField
            With newField
                .Name = "C4081_OOTH"
                .FType = SAFDataType.SAFCurrencyType
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldAttributeFieldProtected) = True
            End With
            .Add(newField)

            newField = .newField
            With newField
                .Name = "C4082_ORH"
                .FType = SAFDataType.SAFCurrencyType
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldAttributeFieldProtected) = True
            End With
            .Add(newField)

            newField = .newField
            With newField
                .Name = "C4083_OP"
                .FType = SAFDataType.SAFCurrencyType
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldAttributeFieldProtected) = True
            End With
            .Add(newField)

            newField = .newField
            With newField
                .Name = "C4091_RH"
                .FType = SAFDataType.SAFCurrencyType
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldAttributeFieldProtected) = True
            End With
            .Add(newField)

            newField = .newField
            With newField
                .Name = "C4092_TH"
                .FType = SAFDataType.SAFCurrencyType
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldAttributeFieldProtected) = True
            End With
            .Add(newField)

            newField = .newField
            With newField
                .Name = "C4100_LOOBURN"
                .FType = SAFDataType.SAFCurrencyType
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldAttributeFieldProtected) = True
            End With
            .Add(newField)

            newField = .newField
            With newField
                .Name = "C4110_KOKULU"
                .FType = SAFDataType.SAFCurrencyType
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldAttributeFieldProtected) = True
            End With
            .Add(newField)

            newField = .newField
            With newField
                .Name = "C4120_TEKULU"
                .FType = SAFDataType.SAFCurrencyType
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldAttributeFieldProtected) = True
            End With
            .Add(newField)

            newField = .newField
            With newField
                .Name = "C4130_MES"
                .FType = SAFDataType.SAFCurrencyType
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldAttributeFieldProtected) = True
            End With
            .Add(newField)

            newField = .newField
            With newField
                .Name = "C4150_EITM"
                .FType = SAFDataType.SAFCurrencyType
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldAttributeFieldProtected) = True
            End With
            .Add(newField)

            newField = .newField
            With newField
                .Name = "C4160_EISM"
                .FType = SAFDataType.SAFCurrencyType
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldAttributeFieldProtected) = True
            End With
            .Add(newField)

            newField = .newField
            With newField
                .Name = "C5000_KI"
                .FType = SAFDataType.SAFCurrencyType
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldAttributeFieldProtected) = True
            End With
            .Add(newField)

            newField = .newField
            With newField
                .Name = "C5010_IKIKUU"
                .FType = SAFDataType.SAFCurrencyType
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldAttributeFieldProtected) = True
            End With
            .Add(newField)

            newField = .newField
            With newField
                .Name = "C5040_IKASSUMMA"
                .FType = SAFDataType.SAFCurrencyType
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldAttributeFieldProtected) = True
            End With
            .Add(newField)

            newField = .newField
            With newField
                .Name = "C5100_KYKULUKUU"
                .FType = SAFDataType.SAFCurrencyType
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldAttributeFieldProtected) = True
            End With
            .Add(newField)

            newField = .newField
            With newField
                .Name = "C5180_MAKI"
                .FType = SAFDataType.SAFCurrencyType
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldAttributeFieldProtected) = True
            End With
            .Add(newField)

            newField = .newField
            With newField
                .Name = "C6010_TRSR"
                .FType = SAFDataType.SAFCurrencyType
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldAttributeFieldProtected) = True
            End With
            .Add(newField)

            newField = .newField
            With newField
                .Name = "C6020_INTR"
                .FType = SAFDataType.SAFCurrencyType
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldAttributeFieldProtected) = True
            End With
            .Add(newField)

            newField = .newField
            With newField
                .Name = "C6030_KVARA"
                .FType = SAFDataType.SAFCurrencyType
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldAttributeFieldProtected) = True
            End With
            .Add(newField)

            newField = .newField
            With newField
                .Name = "C6040_KKT"
                .FType = SAFDataType.SAFCurrencyType
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldAttributeFieldProtected) = True
            End With
            .Add(newField)

            newField = .newField
            With newField
                .Name = "C6050_PISTIS"
                .FType = SAFDataType.SAFCurrencyType
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldAttributeFieldProtected) = True
            End With
            .Add(newField)

            newField = .newField
            With newField
                .Name = "C6060_LM"
                .FType = SAFDataType.SAFCurrencyType
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldAttributeFieldProtected) = True
            End With
            .Add(newField)

            newField = .newField
            With newField
                .Name = "C6070_PDOKVM"
                .FType = SAFDataType.SAFCurrencyType
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldAttributeFieldProtected) = True
            End With
            .Add(newField)

            newField = .newField
            With newField
                .Name = "C6080_KVMMUU"
                .FType = SAFDataType.SAFCurrencyType
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldAttributeFieldProtected) = True
            End With
            .Add(newField)

            newField = .newField
            With newField
                .Name = "C6090_VPK"
                .FType = SAFDataType.SAFCurrencyType
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldAttributeFieldProtected) = True
            End With
            .Add(newField)

            newField = .newField
            With newField
                .Name = "C6100_OSK"
                .FType = SAFDataType.SAFCurrencyType
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldAttributeFieldProtected) = True
            End With
            .Add(newField)

            newField = .newField
            With newField
                .Name = "C6110_KAHJ"
                .FType = SAFDataType.SAFCurrencyType
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldAttributeFieldProtected) = True
            End With
            .Add(newField)

            newField = .newField
            With newField
                .Name = "C6120_LAEN"
                .FType = SAFDataType.SAFCurrencyType
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldAttributeFieldProtected) = True
            End With
            .Add(newField)

            newField = .newField
            With newField
                .Name = "C6130_KRKAH"
                .FType = SAFDataType.SAFCurrencyType
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldAttributeFieldProtected) = True
            End With
            .Add(newField)

            newField = .newField
            With newField
                .Name = "C7008_DIVKOKKU"
                .FType = SAFDataType.SAFCurrencyType
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldAttributeFieldProtected) = True
            End With
            .Add(newField)

            newField = .newField
            With newField
                .Name = "C7009_DIVMADAL"
                .FType = SAFDataType.SAFCurrencyType
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldAttributeFieldProtected) = True
            End With
            .Add(newField)

            newField = .newField
            With newField
                .Name = "C7010_VMMAKSUST"
                .FType = SAFDataType.SAFCurrencyType
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldAttributeFieldProtected) = True
            End With
            .Add(newField)

            newField = .newField
            With newField
                .Name = "C7012_VMKESUMMA"
                .FType = SAFDataType.SAFCurrencyType
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldAttributeFieldProtected) = True
            End With
            .Add(newField)

            newField = .newField
            With newField
                .Name = "C7014_LAHKUMISMAKS"
                .FType = SAFDataType.SAFCurrencyType
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldAttributeFieldProtected) = True
            End With
            .Add(newField)

            newField = .newField
            With newField
                .Name = "C7016_CFC"
                .FType = SAFDataType.SAFCurrencyType
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldAttributeFieldProtected) = True
            End With
            .Add(newField)

            newField = .newField
            With newField
                .Name = "C7020_OMAKAPSMENNE2015"
                .FType = SAFDataType.SAFCurrencyType
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldAttributeFieldProtected) = True
            End With
            .Add(newField)

            newField = .newField
            With newField
                .Name = "C7030_OMAKAPSM"
                .FType = SAFDataType.SAFCurrencyType
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldAttributeFieldProtected) = True
            End With
            .Add(newField)

            newField = .newField
            With newField
                .Name = "C7060_OMAKAPVM"
                .FType = SAFDataType.SAFCurrencyType
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldAttributeFieldProtected) = True
            End With
            .Add(newField)

            newField = .newField
            With newField
                .Name = "C7070_OMAKAPVALJAMAKSMATA"
                .FType = SAFDataType.SAFCurrencyType
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldAttributeFieldProtected) = True
            End With
            .Add(newField)

            newField = .newField
            With newField
                .Name = "C7180_VRVAHENDUS"
                .FType = SAFDataType.SAFCurrencyType
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldAttributeFieldProtected) = True
            End With
            .Add(newField)

            newField = .newField
            With newField
                .Name = "C7190_VRVMTMKASUTAMATA"
                .FType = SAFDataType.SAFCurrencyType
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldAttributeFieldProtected) = True
            End With
            .Add(newField)

            newField = .newField
            With newField
                .Name = "C7310_MVVMDIV"
                .FType = SAFDataType.SAFCurrencyType
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldAttributeFieldProtected) = True
            End With
            .Add(newField)

            newField = .newField
            With newField
                .Name = "C7311_MVVMMMDIV"
                .FType = SAFDataType.SAFCurrencyType
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldAttributeFieldProtected) = True
            End With
            .Add(newField)

            newField = .newField
            With newField
                .Name = "C7320_MVVMOMAKAP"
                .FType = SAFDataType.SAFCurrencyType
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldAttributeFieldProtected) = True
            End With
            .Add(newField)

            newField = .newField
            With newField
                .Name = "C7330_MVVMKASUTAMATA"
                .FType = SAFDataType.SAFCurrencyType
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldAttributeFieldProtected) = True
            End With
            .Add(newField)

            newField = .newField
            With newField
                .Name = "C7331_MVMMDIVKASUTAMATA"
                .FType = SAFDataType.SAFCurrencyType
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldAttributeFieldProtected) = True
            End With
            .Add(newField)

            newField = .newField
            With newField
                .Name = "C7600_KASUM"
                .FType = SAFDataType.SAFCurrencyType
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldAttributeFieldProtected) = True
            End With
            .Add(newField)

            newField = .newField
            With newField
                .Name = "C7610_TULU"
                .FType = SAFDataType.SAFCurrencyType
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldAttributeFieldProtected) = True
            End With
            .Add(newField)

            newField = .newField
            With newField
                .Name = "C7620_KAHJUM"
                .FType = SAFDataType.SAFCurrencyType
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldAttributeFieldProtected) = True
            End With
            .Add(newField)

            newField = .newField
            With newField
                .Name = "C7660_EELMAASTATMVAHENDUS"
                .FType = SAFDataType.SAFCurrencyType
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldAttributeFieldProtected) = True
            End With
            .Add(newField)

            newField = .newField
            With newField
                ' MONTHNUM and YEARNUM are the two columns of the I_WRTSD_15_YearNum_MonthNum
                ' index declared in Attributes 55, which lists them as YearNum then MonthNum.
                .Name = "MONTHNUM"
                .FType = SAFDataType.SAFIntegerType
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldAttributeFieldProtected) = True
            End With
            .Add(newField)

            newField = .newField
            With newField
                .Name = "YEARNUM"
                .FType = SAFDataType.SAFIntegerType
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldAttributeFieldProtected) = True
            End With
            .Add(newField)


            ' Each of the ten set fields from here on links to a child object of the same name.
            ' LinkQuery names the child column IDWRTSD_15 with a placeholder, and the LinkProperty
            ' pairs that column with this object's ID field.
            newField = .newField
            With newField
                .Name = "WRTSDL3_2_15"
                .FType = SAFDataType.SAFSetType
                .LinkObject = "WRTSDL3_2_15"
                ' All ten set fields use the same LinkAttributes value. The same ten names, each
                ' with IDWRTSD_15 and False, are listed in Attributes 39, so adding or removing a
                ' set field here means changing that array and its bounds too.
                .LinkAttributes = 8195
                .LinkQuery = "IDWRTSD_15=<?>"

                With .LinkProperty
                    .Name = "IDWRTSD_15"
                    .Value = "ID"
                End With
            End With
            .Add(newField)

            newField = .newField
            With newField
                .Name = "WRTSDL3_3_15"
                .FType = SAFDataType.SAFSetType
                .LinkObject = "WRTSDL3_3_15"
                .LinkAttributes = 8195
                .LinkQuery = "IDWRTSD_15=<?>"

                With .LinkProperty
                    .Name = "IDWRTSD_15"
                    .Value = "ID"
                End With
            End With
            .Add(newField)

            newField = .newField
            With newField
                .Name = "WRTSDL6_140_15"
                .FType = SAFDataType.SAFSetType
                .LinkObject = "WRTSDL6_140_15"
                .LinkAttributes = 8195
                .LinkQuery = "IDWRTSD_15=<?>"

                With .LinkProperty
                    .Name = "IDWRTSD_15"
                    .Value = "ID"
                End With
            End With
            .Add(newField)

            newField = .newField
            With newField
                .Name = "WRTSDL6_200_15"
                .FType = SAFDataType.SAFSetType
                .LinkObject = "WRTSDL6_200_15"
                .LinkAttributes = 8195
                .LinkQuery = "IDWRTSD_15=<?>"

                With .LinkProperty
                    .Name = "IDWRTSD_15"
                    .Value = "ID"
                End With
            End With
            .Add(newField)

            newField = .newField
            With newField
                .Name = "WRTSDL7_100_15"
                .FType = SAFDataType.SAFSetType
                .LinkObject = "WRTSDL7_100_15"
                .LinkAttributes = 8195
                .LinkQuery = "IDWRTSD_15=<?>"

                With .LinkProperty
                    .Name = "IDWRTSD_15"
                    .Value = "ID"
                End With
            End With
            .Add(newField)

            newField = .newField
            With newField
                .Name = "WRTSDL7_200_15"
                .FType = SAFDataType.SAFSetType
                .LinkObject = "WRTSDL7_200_15"
                .LinkAttributes = 8195
                .LinkQuery = "IDWRTSD_15=<?>"

                With .LinkProperty
                    .Name = "IDWRTSD_15"
                    .Value = "ID"
                End With
            End With
            .Add(newField)

            newField = .newField
            With newField
                .Name = "WRTSDL7_400_15"
                .FType = SAFDataType.SAFSetType
                .LinkObject = "WRTSDL7_400_15"
                .LinkAttributes = 8195
                .LinkQuery = "IDWRTSD_15=<?>"

                With .LinkProperty
                    .Name = "IDWRTSD_15"
                    .Value = "ID"
                End With
            End With
            .Add(newField)

            newField = .newField
            With newField
                .Name = "WRTSDL7_500_15"
                .FType = SAFDataType.SAFSetType
                .LinkObject = "WRTSDL7_500_15"
                .LinkAttributes = 8195
                .LinkQuery = "IDWRTSD_15=<?>"

                With .LinkProperty
                    .Name = "IDWRTSD_15"
                    .Value = "ID"
                End With
            End With
            .Add(newField)

            newField = .newField
            With newField
                ' The last two set fields have names without the _15 suffix but still link back
                ' through IDWRTSD_15 like the others.
                .Name = "WRTSDL3_4"
                .FType = SAFDataType.SAFSetType
                .LinkObject = "WRTSDL3_4"
                .LinkAttributes = 8195
                .LinkQuery = "IDWRTSD_15=<?>"

                With .LinkProperty
                    .Name = "IDWRTSD_15"
                    .Value = "ID"
                End With
            End With
            .Add(newField)

            newField = .newField
            With newField
                .Name = "WRTSDL2_2"
                .FType = SAFDataType.SAFSetType
                .LinkObject = "WRTSDL2_2"
                .LinkAttributes = 8195
                .LinkQuery = "IDWRTSD_15=<?>"

                With .LinkProperty
                    .Name = "IDWRTSD_15"
                    .Value = "ID"
                End With
            End With
            .Add(newField)


            ' The base query reads every column of the WRTSD_15 table, the same name that SAFType
            ' reports and that the index attribute uses in its index name.
            mData.Query = "SELECT * FROM WRTSD_15"
        End With
    End Sub

    ''' <summary>
    ''' Gives the type name other code uses to identify this object. It matches the table in the
    ''' base query and the class part of the ProgId.
    ''' </summary>
    Private ReadOnly Property SAFType() As String Implements SAFTypeLibNET.ISAFObject.SAFType
        Get
            SAFType = "WRTSD_15"
        End Get
    End Property

    ''' <summary>
    ''' Init and the record operations that follow add no logic of their own. Each forwards to the
    ''' base object and returns its result, so they behave exactly as the generic implementation
    ''' does for the layout built in InitFields.
    ''' </summary>
    Private Function Init() As Boolean Implements SAFTypeLibNET.ISAFObject.Init
        Init = mData.Init
    End Function

    Private Function AddNew() As Boolean Implements SAFTypeLibNET.ISAFObject.AddNew
        ' The base result goes through retval and is returned unchanged; nothing runs between the
        ' call and the return. Update does the same.
        Dim retval As Boolean
        retval = mData.AddNew

        AddNew = retval
    End Function

    Private Function Update() As Boolean Implements SAFTypeLibNET.ISAFObject.Update
        Dim retval As Boolean
        retval = mData.Update

        Update = retval
    End Function

    Private Function CancelUpdate() As Boolean Implements SAFTypeLibNET.ISAFObject.CancelUpdate
        CancelUpdate = mData.CancelUpdate
    End Function

    Private Function Delete() As Boolean Implements SAFTypeLibNET.ISAFObject.Delete
        Delete = mData.Delete
    End Function

    ''' <summary>
    ''' Both arguments go to the base unchanged, including a start of Nothing.
    ''' </summary>
    Private Function Move(ByVal off As Integer, _
           Optional ByVal start As Object = Nothing) As Boolean Implements SAFTypeLibNET.ISAFObject.Move
        Move = mData.Move(off, start)
    End Function


    ''' <summary>
    ''' These four navigation calls move the base object's current record. That is the same position
    ''' BOF, EOF, Bookmark and Field read, since all of them forward to mData.
    ''' </summary>
    Private Function FirstRec() As Boolean Implements SAFTypeLibNET.ISAFObject.FirstRec
        FirstRec = mData.FirstRec()
    End Function

    Private Function LastRec() As Boolean Implements SAFTypeLibNET.ISAFObject.LastRec
        LastRec = mData.LastRec()
    End Function

    Private Function PrevRec() As Boolean Implements SAFTypeLibNET.ISAFObject.PrevRec
        PrevRec = mData.PrevRec()
    End Function

    Private Function NextRec() As Boolean Implements SAFTypeLibNET.ISAFObject.NextRec
        NextRec = mData.NextRec()
    End Function

    ''' <summary>
    ''' Count is read from the base object on each access, so it reflects the base's current state.
    ''' </summary>
    Private ReadOnly Property Count() As Integer Implements SAFTypeLibNET.ISAFObject.Count
        Get
            Count = mData.Count
        End Get
    End Property

    ''' <summary>
    ''' The defaults are memberQuery True, deep False and localQuery False. Explicit and default
    ''' values alike are forwarded unchanged.
    ''' </summary>
    Private Function Requery(Optional ByVal memberQuery As Boolean = True, _
           Optional ByVal deep As Boolean = False, _
           Optional ByVal localQuery As Boolean = False) As Boolean Implements SAFTypeLibNET.ISAFObject.Requery
        Requery = mData.Requery(memberQuery, deep, localQuery)
    End Function

    ''' <summary>
    ''' vFind and direction are forwarded as given; when direction is omitted, 0 is sent.
    ''' </summary>
    Private Function Find(ByVal vFind As String, _
           Optional ByVal direction As SAFTypeLibNET.SAFFindDirectionEnum = 0) As Boolean Implements SAFTypeLibNET.ISAFObject.Find
        Find = mData.Find(vFind, direction)
    End Function

    ''' <summary>
    ''' Passes the new field set to the base object. The declarations in InitFields, the index
    ''' attribute and the link list in Attributes 39 are not adjusted by this call.
    ''' </summary>
    Private Function ChangeStructure(ByVal newFields As SAFTypeLibNET.ISAFFields) As Boolean Implements SAFTypeLibNET.ISAFObject.ChangeStructure
        ChangeStructure = mData.ChangeStructure(newFields)
    End Function

    ''' <summary>
    ''' This is the base object's own link property, not one of the LinkProperty settings made for
    ''' the set fields in InitFields.
    ''' </summary>
    Private ReadOnly Property LinkProperty() As SAFTypeLibNET.ISAFProperty Implements SAFTypeLibNET.ISAFObject.LinkProperty
        Get
            LinkProperty = mData.LinkProperty
        End Get
    End Property

    ''' <summary>
    ''' rows defaults to -1 and includeBookmarks to True. All four arguments go to the base
    ''' unchanged, and its result is returned as an Object.
    ''' </summary>
    Private Function GetRows(Optional ByVal rows As Integer = -1, _
           Optional ByVal start As Object = Nothing, _
           Optional ByVal fields As Object = Nothing, _
           Optional ByVal includeBookmarks As Boolean = True) _
           As Object Implements SAFTypeLibNET.ISAFObject.GetRows
        GetRows = mData.GetRows(rows, start, fields, includeBookmarks)
    End Function

    ''' <summary>
    ''' Returns the same field collection that InitFields filled, read from the base object.
    ''' </summary>
    Private ReadOnly Property Fields() As SAFTypeLibNET.ISAFFields Implements SAFTypeLibNET.ISAFObject.Fields
        Get
            Fields = mData.Fields
        End Get
    End Property

    ''' <summary>
    ''' let_Field routes through the Field setter rather than straight to the base, so callers using
    ''' either form get the same object and dotted-name handling.
    ''' </summary>
    Private Sub let_Field(ByVal pIndex As String, _
           ByVal pValue As Object) Implements SAFTypeLibNET.ISAFObject.let_Field
        Field(pIndex) = pValue
    End Sub

    ''' <summary>
    ''' Reads come straight from the base object; writes take one of three routes below.
    ''' </summary>
    Private Property Field(ByVal pIndex As String) As Object Implements SAFTypeLibNET.ISAFObject.Field
        Get
            Field = mData.Field(pIndex)
        End Get
        Set(ByVal Value As Object)
            ' Objects other than strings are stored through the base property's setter. String is
            ' a .NET reference type, so IsReference alone would send strings down this route; the
            ' TypeOf test keeps them with numbers, dates and other plain values.
            If IsReference(Value) AndAlso Not TypeOf Value Is String Then
                mData.Field(pIndex) = Value
            Else
                ' A plain value written to a dotted name goes into a linked object. InStr finds
                ' the first dot, Left takes the part before it and Mid takes the rest. For
                ' "WRTSDL2_2.X", dotPos is 10, the field WRTSDL2_2 is fetched and X is set on it.
                ' With more than one dot, everything after the first is passed on unchanged.
                Dim dotPos As Integer
                dotPos = InStr(1, pIndex, ".")
                If dotPos > 0 Then
                    ' This is the only place the wrapper itself writes attribute 7 to the base. It
                    ' happens on every dotted write, before the linked object is fetched.
                    mData.let_Attributes(7, True)
                    Dim fld As ISAFObject
                    ' The field before the dot must hold an object implementing ISAFObject, or the
                    ' conversion on this assignment throws. If it holds Nothing, the next line
                    ' fails instead.
                    fld = mData.Field(Left(pIndex, dotPos - 1))
                    ' The linked object's own Field setter handles the remaining name, so its
                    ' rules, not this class's, decide what happens to it.
                    fld.Field(Mid(pIndex, dotPos + 1)) = Value
                Else
                    ' Plain names with plain values go through let_Field, the value form of the
                    ' base assignment.
                    mData.let_Field(pIndex, Value)
                End If
            End If


        End Set
    End Property

    ''' <summary>
    ''' Order and Filter are kept only by the base object; this wrapper reads and writes them
    ''' without checks.
    ''' </summary>
    Private Property Order() As String Implements SAFTypeLibNET.ISAFObject.Order
        Get
            Order = mData.Order
        End Get
        Set(ByVal Value As String)
            mData.Order = Value
        End Set
    End Property

    Private Property Filter() As String Implements SAFTypeLibNET.ISAFObject.Filter
        Get
            Filter = mData.Filter
        End Get
        Set(ByVal Value As String)
            mData.Filter = Value
        End Set
    End Property

    ''' <summary>
    ''' Writing Query replaces the SELECT * FROM WRTSD_15 that InitFields set on the base object.
    ''' </summary>
    Private Property Query() As String Implements SAFTypeLibNET.ISAFObject.Query
        Get
            Query = mData.Query
        End Get
        Set(ByVal Value As String)
            mData.Query = Value
        End Set
    End Property

    ''' <summary>
    ''' BOF and EOF are the base object's flags for its current position.
    ''' </summary>
    Private ReadOnly Property BOF() As Boolean Implements SAFTypeLibNET.ISAFObject.BOF
        Get
            BOF = mData.BOF
        End Get
    End Property

    Private ReadOnly Property EOF() As Boolean Implements SAFTypeLibNET.ISAFObject.EOF
        Get
            EOF = mData.EOF
        End Get
    End Property

    ''' <summary>
    ''' Checks the base object first and, on failure, copies the base's attribute 37 into
    ''' mErrorDescription, which Attributes 37 on this wrapper then returns. The text is not cleared
    ''' on success, so it keeps the last failure until another failed check overwrites it.
    ''' </summary>
    Private ReadOnly Property IsValid() As Boolean Implements SAFTypeLibNET.ISAFObject.IsValid
        Get
            Dim retval As Boolean
            retval = mData.IsValid

            If retval = False Then
                mErrorDescription = mData.Attributes(37)
                IsValid = False
                Exit Property
            End If

            ' A base object positioned at EOF counts as valid.
            If mData.EOF = True Then
                IsValid = True
                Exit Property
            End If
            IsValid = retval
        End Get
    End Property

    ''' <summary>
    ''' Bookmarks are exchanged with the base unchanged; this wrapper does not inspect them.
    ''' </summary>
    Private Property Bookmark() As Object Implements SAFTypeLibNET.ISAFObject.Bookmark
        Get
            Bookmark = mData.Bookmark
        End Get
        Set(ByVal Value As Object)
            mData.Bookmark = Value
        End Set
    End Property

    ''' <summary>
    ''' let_Attributes routes through the Attributes setter, so both forms share the same
    ''' object/value split.
    ''' </summary>
    Private Sub let_Attributes(ByVal pIndex As SAFTypeLibNET.ISAFObjectAttributeEnum, _
           ByVal pValue As Object) Implements SAFTypeLibNET.ISAFObject.let_Attributes
        Attributes(pIndex) = pValue
    End Sub

    ''' <summary>
    ''' Some indexes are answered here instead of by the base: 55 with index definitions, 39 with
    ''' the list of linked children, 37 with the last error text, and 3 and 6 always with False.
    ''' Every other index is read from the base. The setter forwards every index, including these,
    ''' so a write to one of them reaches the base but does not change what this getter returns.
    ''' </summary>
    Private Property Attributes(ByVal index As SAFTypeLibNET.ISAFObjectAttributeEnum) As Object Implements SAFTypeLibNET.ISAFObject.Attributes
        Get

            Select Case index
                Case 55

                    ' A new parameter collection is built on every read, so a caller changing it
                    ' does not affect later reads. Building it needs mSAFConnect to be set.
                    Dim indexParams As SAFParamsTypeLib.ISAFParams
                    indexParams = mSAFConnect.Parent.newISAFParams
                    ' The clustered and primary entries both name ID, matching the primary key and
                    ' ascending index set on the ID field in InitFields.
                    ParamsValue(indexParams, "Clustered") = "ID"
                    ' This is one named index over two fields, with Field_1 and Field_2 giving
                    ' their order: year first, then month. The names refer to the YEARNUM and
                    ' MONTHNUM fields, written here in mixed case.
                    ParamsValue(indexParams, "I_WRTSD_15_YearNum_MonthNum", "Field_1") = "YearNum"
                    ParamsValue(indexParams, "I_WRTSD_15_YearNum_MonthNum", "Field_2") = "MonthNum"


                    ParamsValue(indexParams, "Primary") = "ID"


                    ' Index 55 returns a parameter collection, while index 39 below returns a
                    ' two-dimensional array.
                    Attributes = indexParams

                    Exit Property

                Case 39

                    ' Visual Basic array bounds are upper limits, so arr(9, 2) has 10 rows and 3
                    ' columns. There is one row per set field declared in InitFields, holding the
                    ' child object name, the linking column IDWRTSD_15 and False. Adding a set
                    ' field means raising the first bound and adding a row.
                    Dim arr(9, 2) As Object

                    arr(0, 0) = "WRTSDL3_2_15"
                    arr(0, 1) = "IDWRTSD_15"
                    arr(0, 2) = False
                    arr(1, 0) = "WRTSDL3_3_15"
                    arr(1, 1) = "IDWRTSD_15"
                    arr(1, 2) = False
                    arr(2, 0) = "WRTSDL6_140_15"
                    arr(2, 1) = "IDWRTSD_15"
                    arr(2, 2) = False
                    arr(3, 0) = "WRTSDL6_200_15"
                    arr(3, 1) = "IDWRTSD_15"
                    arr(3, 2) = False
                    arr(4, 0) = "WRTSDL7_100_15"
                    arr(4, 1) = "IDWRTSD_15"
                    arr(4, 2) = False
                    arr(5, 0) = "WRTSDL7_200_15"
                    arr(5, 1) = "IDWRTSD_15"
                    arr(5, 2) = False
                    arr(6, 0) = "WRTSDL7_400_15"
                    arr(6, 1) = "IDWRTSD_15"
                    arr(6, 2) = False
                    arr(7, 0) = "WRTSDL7_500_15"
                    arr(7, 1) = "IDWRTSD_15"
                    arr(7, 2) = False
                    arr(8, 0) = "WRTSDL3_4"
                    arr(8, 1) = "IDWRTSD_15"
                    arr(8, 2) = False
                    arr(9, 0) = "WRTSDL2_2"
                    arr(9, 1) = "IDWRTSD_15"
                    arr(9, 2) = False

                    Attributes = arr

                    Exit Property

                ' Returns the text IsValid saved from the base object. Until the first failed
                ' IsValid, it holds the initial value from its declaration.
                Case 37
                    Attributes = mErrorDescription
                    Exit Property
                ' Indexes 3 and 6 are fixed at False for this type, whatever the base object holds
                ' for them.
                Case 3
                    Attributes = False
                    Exit Property
                Case 6
                    Attributes = False
                    Exit Property
                ' Every index not listed above comes from the base object.
                Case Else
                    Attributes = mData.Attributes(index)
                    Exit Property
            End Select


        End Get
        Set(ByVal Value As Object)

            ' This is the same split as in the Field setter: non-string objects use the base
            ' property's setter, while strings and other values use let_Attributes.
            If IsReference(Value) AndAlso Not TypeOf Value Is String Then
                mData.Attributes(index) = Value
            Else
                mData.let_Attributes(index, Value)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Tag is stored on the base object only; the wrapper keeps no copy of its own.
    ''' </summary>
    Private Property Tag() As Object Implements SAFTypeLibNET.ISAFObject.Tag
        Get
            Tag = mData.Tag
        End Get
        Set(ByVal Value As Object)
            mData.Tag = Value
        End Set
    End Property

    ''' <summary>
    ''' Assigning the connection is the step that makes the object usable. The first assignment
    ''' fetches a base implementation from the connection, sets its Parent to this wrapper, hands it
    ''' the same connection and builds the fields. Later assignments change only mSAFConnect: mData
    ''' keeps the connection it was given first, and InitFields does not run again.
    ''' </summary>
    Private Property SAFConnect() As SAFTypeLibNET.ISAFConnect Implements SAFTypeLibNET.ISAFObject.SAFConnect
        Get
            SAFConnect = mSAFConnect
        End Get
        Set(ByVal Value As SAFTypeLibNET.ISAFConnect)
            mSAFConnect = Value
            If mData Is Nothing Then
                mData = mSAFConnect.GetISAFObjectImpl
                ' The base's Parent is this wrapper, while the wrapper's own Parent, held in
                ' mParent, stays whatever callers set.
                mData.[Parent] = Me

                mData.SAFConnect = mSAFConnect
                ' InitFields runs only once mData exists, since every step in it goes through
                ' mData.
                InitFields()
            End If

        End Set
    End Property

    ''' <summary>
    ''' mParent is stored and returned only here and is never passed to the base object.
    ''' </summary>
    Private Property Parent() As SAFTypeLibNET.ISAFObject Implements SAFTypeLibNET.ISAFObject.Parent
        Get
            Parent = mParent
        End Get

        Set(ByVal Value As SAFTypeLibNET.ISAFObject)
            mParent = Value
        End Set
    End Property


End Class
