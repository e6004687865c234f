' Implements a COM-visible ISAFObject for WPTSM records: it wraps a generic data object and fills
' WPTaxReturnRow with aggregated payroll amounts. Almost every interface member forwards to mData,
' which is created only when SAFConnect is first assigned, so that setter must run before any
' other member. MakeReport, reached through Execute, reads one WPTSM record and builds per-user
' temporary tables for each person's period and amounts. It then writes the grouped, rounded
' results into WPTaxReturnRow under that record's ID. Option Compare Text makes every string
' comparison here case-insensitive, including the Select Case tests on method names and order
' codes.
Option Compare Text

Imports Mellaria
Imports Mellaria.SAF
Imports Mellaria.SAF.ServFunctions
Imports Mellaria.SAF.ServFunctions.SAFServFunctions
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib

''' <summary>
''' Registers the class under ProgId WPTSM_NET.WPTSM with no generated class interface, so COM
''' clients bind through ISAFObject. The public MakeReport and AfterUpdate functions are reached by
''' name through Execute.
''' </summary>
<System.Runtime.InteropServices.ComVisible(True)> _
<System.Runtime.InteropServices.ProgId("WPTSM_NET.WPTSM")> _
<System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.None)> _
<System.Runtime.InteropServices.ComDefaultInterface(GetType(ISAFObject))> _
Public Class WPTSM
  Implements ISAFObject

  ''' <summary>
  ''' Connection used for SQL execution, options, table filters, translation and the user ID that
  ''' names the temporary tables.
  ''' </summary>
  Private mSAFConnect As ISAFConnect
  ''' <summary>
  ''' Inner generic object created in the SAFConnect setter; it holds the fields, cursor, query and
  ''' attributes that most members forward to.
  ''' </summary>
  Private mData As ISAFObject
  ''' <summary>
  ''' Stored and returned by the Parent property only; nothing else in this class reads it.
  ''' </summary>
  Private mParent As ISAFObject
  ''' <summary>
  ''' Set by IsValid and returned through Attributes(SAFOA_ErrorDescription). A successful
  ''' validation does not clear it, so it keeps the last message until another failure overwrites
  ''' it.
  ''' </summary>
  Private mErrorDescription As String = ""

  ''' <summary>
  ''' Checks the current record before it is saved. A failure in the inner object wins and its own
  ''' error text is copied. An empty recordset counts as valid, and otherwise only EndDate is
  ''' checked.
  ''' </summary>
  Private ReadOnly Property IsValid() As Boolean Implements ISAFObject.IsValid
    Get
      If Not mData.IsValid Then
        mErrorDescription = mData.Attributes(ISAFObjectAttributeEnum.SAFOA_ErrorDescription)
        Return False
      End If
      If mData.EOF Then Return True
      ' OrElse keeps the String conversion from running on DBNull. The message is the translated
      ' field name followed directly by the translated "must have a value" text, with no separator
      ' added.
      If IsDBNull(mData.Field("EndDate")) OrElse CType(mData.Field("EndDate"), String) = "" Then
        mErrorDescription = mSAFConnect.Parent.Translate("EndDate", SAFLanguageEnum.SAFLNG_UINTERFACE, SAFLanguageEnum.SAFLNG_DATABASE) & mSAFConnect.Parent.Translate("Err_MustHaveAValue", SAFLanguageEnum.SAFLNG_UINTERFACE, SAFLanguageEnum.SAFLNG_DATABASE)
        Return False
      End If
      Return True
    End Get
  End Property

  ''' <summary>
  ''' Builds the report for the WPTSM record whose ID is in pParams, optionally reporting progress
  ''' through a "CallBack" parameter. On success it returns True and sets "ReturnID". If the
  ''' callback cancels, it sets "Cancelled" and returns False. Any runtime error lands in the
  ''' cleanup block and returns False.
  ''' </summary>
  Function MakeReport(ByRef pParams As ISAFParams)
    Dim vRet
    Dim sDocDateRange, sAmountField As String
    Dim vCurrencyChanged, vIsReference As Boolean
    Dim sPTF, sSelect, sTmp, sPrecision As String
    Dim vCallBack As ISAFCallback = Nothing
    Dim vRS As ISAFObject
    Dim sFilterPerson, sTmpWPTSM, sTmpWPTSMIncome As String
    Dim vWPTSM_OK As Boolean
    sTmpWPTSM = ""
    sTmpWPTSMIncome = ""
    vRet = False
    ' From here every runtime error jumps to ExitMakeReport, where the temporary tables are
    ' dropped. Because vWPTSM_OK is still False at that point, the error message box is shown.
    On Error GoTo ExitMakeReport
    If pParams.Exists("CallBack") Then
      vCallBack = ParamsValue(pParams, "CallBack")
    End If
    If vCallBack Is Nothing = False Then
      ' The main path below calls SetProgressValue 16 times before cleanup, matching the 16 passed
      ' here.
      vCallBack.Notify(1001, enuSAFNotifies.SAFN_ProgressModeOn, "", 16)
    End If
    ' With no "ID" parameter no Case matches, so control falls to ExitMakeReport with a False
    ' result. Only the value fetched with index "1" is used. CLng turns it into a number before it
    ' enters the SQL, so a non-numeric ID raises an error and exits.
    Select Case ParamsCount(pParams, "ID")
      Case Is >= 1
        vRS = mSAFConnect.Parent.InitObject("SELECT * FROM WPTSM WHERE ID=" & CStr(CLng(ParamsValue(pParams, "ID", "1"))), "", "", "", SAFRecordSetType.SAFRST_STD)
        sFilterPerson = ""
        sSelect = ""
        sTmp = ""
        With vRS
          ' A missing record ends the report as a failure.
          If .EOF = True Then GoTo ExitMakeReport
          ' Under Option Compare Text "ref" also matches. The chosen name is reused below both
          ' alone (for example AmountRef) and with the "Account" prefix (AccountAmountRef).
          If CStr(ParamsValue(pParams, "RptCurMode")) = "REF" Then
            sAmountField = "AmountRef"
          Else
            sAmountField = "AmountBase"
          End If
          vCurrencyChanged = (CInt(mSAFConnect.GetOption(0, "GRCurrency", "CurrencyChanged", 0, False)) <> 0)
          'e_ToOtherCurrency or e_ToBaseCurrency
          If vCurrencyChanged And Not CStr(ParamsValue(pParams, "RptCurMode")) = "REF" Or (Not vCurrencyChanged) And CStr(ParamsValue(pParams, "RptCurMode")) = "REF" Then
            vIsReference = True
          End If
          ' vIsReference is True when exactly one of "currency changed" and "mode is REF" holds,
          ' because And binds tighter than Or. Example: option 1 with mode BASE gives True and
          ' rounding to 2 decimals; option 1 with mode REF gives False and rounding to 0 decimals.
          sPrecision = If(vIsReference, "2", "0")
          ' The stored comma list is rebuilt by NumericIDList into plain numbers. A non-numeric
          ' entry raises an error and exits the report.
          If Trim(vRS.Field("WRPERSONIDS")) <> "" Then
            sFilterPerson = " AND P.ID IN(" & NumericIDList(Trim(vRS.Field("WRPERSONIDS"))) & ")"
          End If
          ' Dates before 1900 end the report as a failure. A value that cannot be converted to a
          ' date raises an error and also exits.
          If CDate(vRS.Field("BeginDate")) < #1/1/1900# OrElse CDate(vRS.Field("EndDate")) < #1/1/1900# Then
            GoTo ExitMakeReport
          Else
            ' T is the per-person period table built below, so each person's documents are limited
            ' by that person's own window, not directly by the record's dates.
            sDocDateRange = " AND D.DocDate Between T.BeginDate AND T.EndDate"
          End If
          '#DEFINE#() via SAFUSER
          sPTF = Trim(GetTableFilter(mSAFConnect, "WRPerson", True, "", False, False))
          ' GetTableFilter returns the WRPerson IDs the current user may see; an empty result adds
          ' no restriction.
          If sPTF <> "" Then
            sFilterPerson = sFilterPerson & " AND P.ID IN (" & sPTF & ")"
          End If
          '#DEFINE#() via SAFUSER
          Dim vShowNotAssignedEmployeeCat As Boolean = False
          sPTF = Trim(GetTableFilter(mSAFConnect, "EREmployeeCat", True, "", True, vShowNotAssignedEmployeeCat))
          If sPTF <> "" Then
            ' Keeps a person who has at least one employee category from the allowed list. When
            ' the flag is True after the GetTableFilter call, it also keeps persons with no
            ' category at all.
            sFilterPerson = sFilterPerson & " AND (EXISTS (SELECT * FROM EREmployeeCatRel X INNER JOIN WRPerson Y ON Y.IDEREmployee=X.IDEREmployee WHERE P.ID=Y.ID AND X.IDEREmployeeCat IN (" & sPTF & "))" & If(vShowNotAssignedEmployeeCat, " OR NOT EXISTS (SELECT * FROM EREmployeeCatRel X INNER JOIN WRPerson Y ON Y.IDEREmployee=X.IDEREmployee WHERE P.ID=Y.ID)", "") & ")"
          End If
          Select Case Trim(vRS.Field("EmpOrder"))
            Case "N"
              sSelect = ", E.SurName"
              sTmp = " ORDER BY E.SurName"
            Case "T"
              sSelect = ", P.Code"
              sTmp = " ORDER BY P.Code"
            Case "I"
              sSelect = ", E.IdentityCode"
              sTmp = " ORDER BY E.IdentityCode"
          End Select
          'Clean output table for selected period
          mSAFConnect.ExecuteSQL("DELETE FROM WPTaxReturnRow" & vbCrLf &
                                 "WHERE (IDWPTSM=" & CStr(vRS.Field("ID")) & " OR (IDWPTaxReturn IS NULL AND IDWPTSM IS NULL))", SQLExecuteEnum.SAFS_SEXECUTEIMMEDIATE)
          ' The delete just above removes this record's earlier rows and also rows tied to neither
          ' a tax return nor a WPTSM, so a rerun does not duplicate output. At each checkpoint
          ' like this one, a False answer from Notify is treated as a cancel request.
          If vCallBack Is Nothing = False AndAlso vCallBack.Notify(1001, enuSAFNotifies.SAFN_SetProgressValue, "", Nothing) = False Then
            GoTo CancelMakeReport
          End If
          'It is possible that some employees worked for other company in the same holding for different INN to avoid tax filed - get Max of beginDate (mean last working period) for them
          sTmpWPTSM = "tmpWPTSMPeriod_" & mSAFConnect.UserID
          ' Errors from the drop are ignored. The CREATE that follows runs under the normal
          ' handler and exits the report if the table could not be created.
          On Error Resume Next
          mSAFConnect.ExecuteSQL("IF OBJECT_ID (N'" & sTmpWPTSM & "', N'U') IS NOT NULL DROP TABLE " & sTmpWPTSM, SQLExecuteEnum.SAFS_SEXECUTEIMMEDIATE)
          On Error GoTo ExitMakeReport
          mSAFConnect.ExecuteSQL("CREATE TABLE " & sTmpWPTSM & " (IDWRPerson int, BeginDate datetime, EndDate datetime, IsTaxFreeIncome tinyint, IsResident tinyint)", SQLExecuteEnum.SAFS_SEXECUTEIMMEDIATE)
          ' BeginDate takes the first non-null of three values. First, the latest employment start
          ' on or before the period start whose end is on or after that start or is empty (cast to
          ' int below 2). Second, the earliest start inside the period. Third, the period start
          ' itself. Example: period Jan 1 to Mar 31, no open job at Jan 1, a job starting Feb 10
          ' gives Feb 10. A job open since an earlier year gives that earlier start, widening the
          ' window backwards.
          mSAFConnect.ExecuteSQL("INSERT INTO " & sTmpWPTSM & "(IDWRPerson, IsTaxFreeIncome, IsResident" & vbCrLf &
                                 vbTab & ", BeginDate" & vbCrLf &
                                 vbTab & ", EndDate)" & vbCrLf &
                                 "SELECT P.ID, P.IsTaxFreeIncome, P.IsResident" & vbCrLf &
                                 vbTab & ", coalesce((SELECT MAX(PW.BeginDate) FROM WRPersonWork PW WHERE P.ID=PW.IDWRPerson AND PW.BeginDate<=" & SQLDate(vRS.Field("BeginDate"), False, False) & " AND (PW.EndDate>=" & SQLDate(vRS.Field("BeginDate"), False, False) & " OR cast(PW.EndDate as int)<2))," & vbCrLf &
                                 vbTab & vbTab & vbTab & "(SELECT MIN(PW.BeginDate) FROM WRPersonWork PW WHERE P.ID=PW.IDWRPerson AND PW.BeginDate>" & SQLDate(vRS.Field("BeginDate"), False, False) & " AND PW.BeginDate<=" & SQLDate(vRS.Field("EndDate"), False, False) & ")," & vbCrLf &
                                 vbTab & vbTab & vbTab & SQLDate(vRS.Field("BeginDate"), False, False) & ")" & vbCrLf &
                                 vbTab & ", " & SQLDate(vRS.Field("EndDate"), False, False) & vbCrLf &
                                 "FROM WRPerson P" & vbCrLf &
                                 "WHERE 1=1" & sFilterPerson, SQLExecuteEnum.SAFS_SEXECUTEIMMEDIATE)
          ' Drops persons left without a usable window, so the joins below skip them.
          mSAFConnect.ExecuteSQL("DELETE FROM " & sTmpWPTSM & " WHERE BeginDate IS NULL OR EndDate IS NULL", SQLExecuteEnum.SAFS_SEXECUTEIMMEDIATE)
          If vCallBack Is Nothing = False AndAlso vCallBack.Notify(1001, enuSAFNotifies.SAFN_SetProgressValue, "", Nothing) = False Then
            GoTo CancelMakeReport
          End If
          sTmpWPTSMIncome = "tmpWPTSM_" & mSAFConnect.UserID
          On Error Resume Next
          mSAFConnect.ExecuteSQL("IF OBJECT_ID (N'" & sTmpWPTSMIncome & "', N'U') IS NOT NULL DROP TABLE " & sTmpWPTSMIncome, SQLExecuteEnum.SAFS_SEXECUTEIMMEDIATE)
          On Error GoTo ExitMakeReport
          ' L1V3 is never filled by the inserts below and stays NULL, but it still takes part in
          ' the final GROUP BY.
          mSAFConnect.ExecuteSQL("CREATE TABLE " & sTmpWPTSMIncome & " (IDWRPerson int, IDWRIncome int, L1V3 tinyint, L1V3_1 money, L1V3_2 money, L1V4 money, L1V5 money, L1V6 money, L1V7 money, L1V8 money, L1V9 money, L1V10 money, UnionTax money, L2V11 int)", SQLExecuteEnum.SAFS_SEXECUTEIMMEDIATE)
          ' Each insert that follows joins payout document rows to the period table and
          ' WRPayHoldback. It keeps residents (IsResident<>0) and documents inside the person's
          ' window. Each one sums one PH.Type into its own columns and writes zeros elsewhere, so
          ' the final step can add all rows of a person together.
          If vCallBack Is Nothing = False AndAlso vCallBack.Notify(1001, enuSAFNotifies.SAFN_SetProgressValue, "", Nothing) = False Then
            GoTo CancelMakeReport
          End If
          'Load temp RT payments for selecetd period
          '(2015) Red15
          '3.1.1.1?????? ????????????, ?? ??????? ??????????? ???????
          '3.1.1.2?????? ?????? ??.1, ?? ??????? ??????????? ?????? ????????? ????????? ???????
          '3.1.1.3???????? ????? (????? 1.1.2, 1.1.3 ? 1.1.4 ?? ???????) ???? ?????? ???? ?????? ?????? ????? (1.1.1) ? ???? ??????? ? (2.11)? ?????? ??????? ?????? (2.1) ? ???? ??????? 8
          'Enable INN 0, but Red15 is not enabled in TaxVer Baze
          mSAFConnect.ExecuteSQL("INSERT INTO " & sTmpWPTSMIncome & " (IDWRPerson, L1V3_1, L1V3_2, L1V4, L1V5, L1V6, L1V7, L1V8, L1V9, L1V10, UnionTax)" & vbCrLf &
            "SELECT R.IDWRPerson, 0, SUM(R." & sAmountField & "), 0, 0, 0, 0, 0, 0, 0, 0" & vbCrLf &
            "FROM WDocumentRow R INNER JOIN WDPayout D ON D.ID=R.IDWDocument" & vbCrLf &
            vbTab & "INNER JOIN " & sTmpWPTSM & " T on R.IDWRPerson=T.IDWRPerson" & vbCrLf &
            vbTab & "INNER JOIN WRPayHoldback PH ON R.IDWRPayHoldback=PH.ID" & vbCrLf &
            "WHERE PH.Type=N'P' AND T.IsResident<>0" & sDocDateRange & vbCrLf &
            "GROUP BY R.IDWRPerson", SQLExecuteEnum.SAFS_SEXECUTEIMMEDIATE)
          If vCallBack Is Nothing = False AndAlso vCallBack.Notify(1001, enuSAFNotifies.SAFN_SetProgressValue, "", Nothing) = False Then
            GoTo CancelMakeReport
          End If
          '3.1.2.1??????????????? ???????? ???????
          'Red15
          mSAFConnect.ExecuteSQL("INSERT INTO " & sTmpWPTSMIncome & " (IDWRPerson, L1V3_1, L1V3_2, L1V4, L1V5, L1V6, L1V7, L1V8, L1V9, L1V10, UnionTax)" & vbCrLf &
            "SELECT R.IDWRPerson, 0, 0, SUM(R." & sAmountField & "), SUM(R.Account" & sAmountField & "), 0, 0, 0, 0, 0, 0" & vbCrLf &
            "FROM WDocumentRow R INNER JOIN WDPayout D ON D.ID=R.IDWDocument" & vbCrLf &
            vbTab & "INNER JOIN " & sTmpWPTSM & " T on R.IDWRPerson=T.IDWRPerson" & vbCrLf &
            vbTab & "INNER JOIN WRPayHoldback PH ON R.IDWRPayHoldback=PH.ID" & vbCrLf &
            "WHERE PH.Type=N'O' AND T.IsResident<>0" & sDocDateRange & vbCrLf &
            "GROUP BY R.IDWRPerson", SQLExecuteEnum.SAFS_SEXECUTEIMMEDIATE)
          If vCallBack Is Nothing = False AndAlso vCallBack.Notify(1001, enuSAFNotifies.SAFN_SetProgressValue, "", Nothing) = False Then
            GoTo CancelMakeReport
          End If
          ' Type T rows are grouped per income and tax percent. They carry TaxFree amounts in
          ' L1V3_1, amounts in L1V6 and the percent in L2V11. The income ID becomes NULL when its
          ' code is one of the listed zero or one variants.
          mSAFConnect.ExecuteSQL("INSERT INTO " & sTmpWPTSMIncome & " (IDWRPerson, IDWRIncome" & vbCrLf &
                                 vbTab & ", L1V3_1, L1V3_2, L1V4, L1V5, L1V6, L2V11, L1V7, L1V8, L1V9, L1V10, UnionTax)" & vbCrLf &
                                 "SELECT R.IDWRPerson, (SELECT X.ID FROM WRIncome X WHERE X.ID=R.IDWRIncome AND X.Code NOT IN('0','1','01','001','0001','00001','000001'))" & vbCrLf &
                                 vbTab & ", SUM(R.TaxFree" & sAmountField & "), 0, 0, 0, SUM(R." & sAmountField & "), PH.TaxPercent, 0, 0, 0, 0, 0" & vbCrLf &
                                 "FROM WDocumentRow R INNER JOIN WDPayout D ON D.ID=R.IDWDocument" & vbCrLf &
                                 vbTab & "INNER JOIN " & sTmpWPTSM & " T on R.IDWRPerson=T.IDWRPerson" & vbCrLf &
                                 vbTab & "INNER JOIN WRPayHoldback PH ON R.IDWRPayHoldback=PH.ID" & vbCrLf &
                                 "WHERE PH.Type=N'T' AND T.IsResident<>0" & sDocDateRange & vbCrLf &
                                 "GROUP BY R.IDWRPerson, PH.TaxPercent, R.IDWRIncome", SQLExecuteEnum.SAFS_SEXECUTEIMMEDIATE)
          ' The next insert repeats the type T selection with the same keys but writes only the
          ' Account-prefixed amount into L1V7. Its rows merge with the previous ones in the final
          ' grouping.
          If vCallBack Is Nothing = False AndAlso vCallBack.Notify(1001, enuSAFNotifies.SAFN_SetProgressValue, "", Nothing) = False Then
            GoTo CancelMakeReport
          End If
          '3.2.1.1?????? ????????? ?? ?????????? ????????? ?????? ????? ? ?????? - ?? ???????? ????? ???????? ?????, ?????????? ??-? ???????
          mSAFConnect.ExecuteSQL("INSERT INTO " & sTmpWPTSMIncome & " (IDWRPerson, IDWRIncome" & vbCrLf &
                                 vbTab & ", L1V3_1, L1V3_2, L1V4, L1V5, L1V6, L2V11, L1V7, L1V8, L1V9, L1V10, UnionTax)" & vbCrLf &
                                 "SELECT R.IDWRPerson, (SELECT X.ID FROM WRIncome X WHERE X.ID=R.IDWRIncome AND X.Code NOT IN('0','1','01','001','0001','00001','000001'))" & vbCrLf &
                                 vbTab & ", 0, 0, 0, 0, 0, PH.TaxPercent, SUM(R.Account" & sAmountField & "), 0, 0, 0, 0" & vbCrLf &
                                 "FROM WDocumentRow R INNER JOIN WDPayout D ON D.ID=R.IDWDocument" & vbCrLf &
                                 vbTab & "INNER JOIN " & sTmpWPTSM & " T on R.IDWRPerson=T.IDWRPerson" & vbCrLf &
                                 vbTab & "INNER JOIN WRPayHoldback PH ON R.IDWRPayHoldback=PH.ID" & vbCrLf &
                                 "WHERE PH.Type=N'T' AND T.IsResident<>0" & sDocDateRange & vbCrLf &
                                 "GROUP BY R.IDWRPerson, R.IDWRIncome, PH.TaxPercent", SQLExecuteEnum.SAFS_SEXECUTEIMMEDIATE)
          If vCallBack Is Nothing = False AndAlso vCallBack.Notify(1001, enuSAFNotifies.SAFN_SetProgressValue, "", Nothing) = False Then
            GoTo CancelMakeReport
          End If
          '4.1.1.4?????? ??????, ?? ???????? ?????????? ?? ?????? ??????? ??????? ?? ??????.
          '4.1.1.5?????? ?????????, ????????????, ??????? ? ???????? ??????? ???????? ?? ?????? ???????.
          'Red15
          mSAFConnect.ExecuteSQL("INSERT INTO " & sTmpWPTSMIncome & " (IDWRPerson, L1V3_1, L1V3_2, L1V4, L1V5, L1V6, L1V7, L1V8, L1V9, L1V10, UnionTax)" & vbCrLf &
            "SELECT R.IDWRPerson, 0, 0, 0, 0, 0, 0, SUM(R." & sAmountField & "), 0, 0, 0" & vbCrLf &
            "FROM WDocumentRow R INNER JOIN WDPayout D ON D.ID=R.IDWDocument" & vbCrLf &
            vbTab & "INNER JOIN " & sTmpWPTSM & " T on R.IDWRPerson=T.IDWRPerson" & vbCrLf &
            vbTab & "INNER JOIN WRPayHoldback PH ON R.IDWRPayHoldback=PH.ID" & vbCrLf &
            "WHERE PH.Type=N'I' AND T.IsResident<>0" & sDocDateRange & vbCrLf &
            "GROUP BY R.IDWRPerson", SQLExecuteEnum.SAFS_SEXECUTEIMMEDIATE)
          If vCallBack Is Nothing = False AndAlso vCallBack.Notify(1001, enuSAFNotifies.SAFN_SetProgressValue, "", Nothing) = False Then
            GoTo CancelMakeReport
          End If
          '4.1.1.6------------------------------------------------------------------------------------------------------------------------------------------------------
          'Red15
          mSAFConnect.ExecuteSQL("INSERT INTO " & sTmpWPTSMIncome & " (IDWRPerson, L1V3_1, L1V3_2, L1V4, L1V5, L1V6, L1V7, L1V8, L1V9, L1V10, UnionTax)" & vbCrLf &
            "SELECT R.IDWRPerson, 0, 0, 0, 0, 0, 0, 0, SUM(R.Account" & sAmountField & "), 0, 0" & vbCrLf &
            "FROM WDocumentRow R INNER JOIN WDPayout D ON D.ID=R.IDWDocument" & vbCrLf &
            vbTab & "INNER JOIN " & sTmpWPTSM & " T on R.IDWRPerson=T.IDWRPerson" & vbCrLf &
            vbTab & "INNER JOIN WRPayHoldback PH ON R.IDWRPayHoldback=PH.ID" & vbCrLf &
            "WHERE PH.Type=N'F' AND T.IsResident<>0" & sDocDateRange & vbCrLf &
            "GROUP BY R.IDWRPerson", SQLExecuteEnum.SAFS_SEXECUTEIMMEDIATE)
          If vCallBack Is Nothing = False AndAlso vCallBack.Notify(1001, enuSAFNotifies.SAFN_SetProgressValue, "", Nothing) = False Then
            GoTo CancelMakeReport
          End If
          '4.1.1.8--------------------------------------------------------------------------------------------------------------------------------------------------------
          mSAFConnect.ExecuteSQL("INSERT INTO " & sTmpWPTSMIncome & " (IDWRPerson, L1V3_1, L1V3_2, L1V4, L1V5, L1V6, L1V7, L1V8, L1V9, L1V10, UnionTax)" & vbCrLf &
            "SELECT R.IDWRPerson, 0, 0, 0, 0, 0, 0, 0, 0, SUM(R." & sAmountField & "), 0" & vbCrLf &
            "FROM WDocumentRow R INNER JOIN WDPayout D ON D.ID=R.IDWDocument" & vbCrLf &
            vbTab & "INNER JOIN " & sTmpWPTSM & " T on R.IDWRPerson=T.IDWRPerson" & vbCrLf &
            vbTab & "INNER JOIN WRPayHoldback PH ON R.IDWRPayHoldback=PH.ID" & vbCrLf &
            "WHERE PH.Type=N'K' AND T.IsResident<>0" & sDocDateRange & vbCrLf &
            "GROUP BY R.IDWRPerson", SQLExecuteEnum.SAFS_SEXECUTEIMMEDIATE)
          If vCallBack Is Nothing = False AndAlso vCallBack.Notify(1001, enuSAFNotifies.SAFN_SetProgressValue, "", Nothing) = False Then
            GoTo CancelMakeReport
          End If
          '4.?????????? ??? ? ??????????????? (?? ????? ??? ?????????)
          'Red15
          mSAFConnect.ExecuteSQL("INSERT INTO " & sTmpWPTSMIncome & " (IDWRPerson, L1V3_1, L1V3_2, L1V4, L1V5, L1V6, L1V7, L1V8, L1V9, L1V10, UnionTax)" & vbCrLf &
            "SELECT R.IDWRPerson, 0, 0, 0, 0, 0, 0, 0, 0, 0, SUM(R." & sAmountField & ")" & vbCrLf &
            "FROM WDocumentRow R INNER JOIN WDPayout D ON D.ID=R.IDWDocument" & vbCrLf &
            vbTab & "INNER JOIN " & sTmpWPTSM & " T on R.IDWRPerson=T.IDWRPerson" & vbCrLf &
            vbTab & "INNER JOIN WRPayHoldback PH ON R.IDWRPayHoldback=PH.ID" & vbCrLf &
            "WHERE PH.Type=N'Y' AND T.IsResident<>0" & sDocDateRange & vbCrLf &
            "GROUP BY R.IDWRPerson", SQLExecuteEnum.SAFS_SEXECUTEIMMEDIATE)
          ' The next insert writes the resident rows into WPTaxReturnRow. Rows without a percent
          ' (all but type T) take the person's highest percent from T2, so they merge with that
          ' person's T row that has a NULL income and that percent. Example: a P row and a 10% T
          ' row with NULL income land on one output row. Each value is rounded before summing: at
          ' precision 0, 10.4 + 10.4 gives 20, not 21.
          If vCallBack Is Nothing = False AndAlso vCallBack.Notify(1001, enuSAFNotifies.SAFN_SetProgressValue, "", Nothing) = False Then
            GoTo CancelMakeReport
          End If
          '3.2.1.2??????!?
          '3.2.1.3??????????? ???????????? ?????? ???????????? (?????? ????? ??? ??????? ? ?????? ?????? ??????????? ????????? ???????? ?? 5.3.4)?
          mSAFConnect.ExecuteSQL("INSERT INTO WPTaxReturnRow (IDWPTSM, IDWRPerson, IDWRIncome, L2V11" & vbCrLf &
                                    vbTab & ", L1V3_1, L1V3_2, L1V4, L1V5, L1V6, L1V7, L1V8, L1V9, L1V10, UnionTax)" & vbCrLf &
                                    "SELECT " & CStr(vRS.Field("ID")) & ", T.IDWRPerson, T.IDWRIncome, isnull(T.L2V11,T2.L2V11)" & vbCrLf &
                                    vbTab & ", SUM(round(T.L1V3_1," & sPrecision & ")), SUM(round(T.L1V3_2," & sPrecision & "))" &
                                    ", SUM(round(T.L1V4," & sPrecision & "))" &
                                    ", SUM(round(T.L1V5," & sPrecision & "))" &
                                    ", SUM(round(T.L1V6," & sPrecision & "))" &
                                    ", SUM(round(T.L1V7," & sPrecision & "))" &
                                    ", SUM(round(T.L1V8," & sPrecision & "))" &
                                    ", SUM(round(T.L1V9," & sPrecision & "))" &
                                    ", SUM(round(T.L1V10," & sPrecision & "))" &
                                    ", SUM(round(T.UnionTax," & sPrecision & "))" & vbCrLf &
                                    "FROM " & sTmpWPTSMIncome & " T INNER JOIN WRPerson P ON P.ID=T.IDWRPerson" & vbCrLf &
                                    vbTab & "INNER JOIN EREmployee E ON E.ID=P.IDEREmployee" & vbCrLf &
                                    vbTab & "LEFT JOIN (SELECT TT.IDWRPerson, MAX(TT.L2V11) AS L2V11 FROM " & sTmpWPTSMIncome & " TT GROUP BY TT.IDWRPerson) T2 ON P.ID=T2.IDWRPerson" & vbCrLf &
                                    "GROUP BY T.IDWRPerson, T.IDWRIncome, T.L1V3, isnull(T.L2V11,T2.L2V11)" & sSelect & vbCrLf & sTmp, SQLExecuteEnum.SAFS_SEXECUTEIMMEDIATE)
          ' After this checkpoint the same table name is dropped and recreated with a different
          ' layout for non-residents.
          If vCallBack Is Nothing = False AndAlso vCallBack.Notify(1001, enuSAFNotifies.SAFN_SetProgressValue, "", Nothing) = False Then
            GoTo CancelMakeReport
          End If
          'Temp12
          On Error Resume Next
          ' Errors from this drop are ignored, as with the earlier drops.
          mSAFConnect.ExecuteSQL("IF OBJECT_ID (N'" & sTmpWPTSMIncome & "', N'U') IS NOT NULL DROP TABLE " & sTmpWPTSMIncome, SQLExecuteEnum.SAFS_SEXECUTEIMMEDIATE)
          On Error GoTo ExitMakeReport
          mSAFConnect.ExecuteSQL("CREATE TABLE " & sTmpWPTSMIncome & vbTab & "(IDWRPerson int, IDWROECD int, L2V7 money, L2V8 money, L2V9 money, L2V10 money, L2V11 int, L2V13 money, L2V14 money)", SQLExecuteEnum.SAFS_SEXECUTEIMMEDIATE)
          If vCallBack Is Nothing = False AndAlso vCallBack.Notify(1001, enuSAFNotifies.SAFN_SetProgressValue, "", Nothing) = False Then
            GoTo CancelMakeReport
          End If
          'Red15
          mSAFConnect.ExecuteSQL("INSERT INTO " & sTmpWPTSMIncome & " (IDWRPerson, IDWROECD" & vbCrLf &
                                      vbTab & ", L2V7, L2V8" & vbCrLf &
                                      vbTab & ", L2V9, L2V10, L2V11" & vbCrLf &
                                      vbTab & ", L2V13, L2V14)" & vbCrLf &
                                      "SELECT R.IDWRPerson, R.IDWROECD" & vbCrLf &
                                      vbTab & ", SUM(case when PH.Type=N'O' then R." & sAmountField & " else 0 end), SUM(case when PH.Type=N'O' then R.Account" & sAmountField & " else 0 end)" & vbCrLf &
                                      vbTab & ", MAX(round(TMX.AccountAmount," & sPrecision & ")), MAX(round(TMX.Amount," & sPrecision & ")), TMX.TaxPercent" & vbCrLf &
                                      vbTab & ", SUM(case when PH.Type=N'I' then R." & sAmountField & " else 0 end), SUM(case when PH.Type=N'I' then R.Account" & sAmountField & " else 0 end)" & vbCrLf &
                                      "FROM WDocumentRow R INNER JOIN WDPayout D ON D.ID=R.IDWDocument" & vbCrLf &
                                      vbTab & "INNER JOIN " & sTmpWPTSM & " T ON R.IDWRPerson=T.IDWRPerson" & vbCrLf &
                                      vbTab & "INNER JOIN WRPayHoldback PH ON R.IDWRPayHoldback=PH.ID" & vbCrLf &
                                      vbTab & "LEFT JOIN (SELECT R.IDWRPerson, R.IDWROECD, SUM(R.Account" & sAmountField & ") AS AccountAmount, SUM(R." & sAmountField & ") AS Amount, PH.TaxPercent" & vbCrLf &
                                      vbTab & vbTab & vbTab & "FROM WDocumentRow R INNER JOIN WDPayout D ON D.ID=R.IDWDocument" & vbCrLf &
                                      vbTab & vbTab & vbTab & vbTab & "INNER JOIN " & sTmpWPTSM & " T ON R.IDWRPerson=T.IDWRPerson" & vbCrLf &
                                      vbTab & vbTab & vbTab & vbTab & "INNER JOIN WRPayHoldback PH ON R.IDWRPayHoldback=PH.ID" & vbCrLf &
                                      vbTab & vbTab & vbTab & "WHERE PH.Type=N'T' AND T.IsResident=0" & sDocDateRange & vbCrLf &
                                      vbTab & vbTab & vbTab & "GROUP BY R.IDWRPerson, R.IDWROECD, PH.TaxPercent) TMX ON R.IDWRPerson=TMX.IDWRPerson AND R.IDWROECD=TMX.IDWROECD" & vbCrLf &
                                      "WHERE PH.Type IN('O', 'I', 'T') AND T.IsResident=0" & sDocDateRange & vbCrLf &
                                      "GROUP BY R.IDWRPerson, R.IDWROECD, TMX.TaxPercent", SQLExecuteEnum.SAFS_SEXECUTEIMMEDIATE)
          If vCallBack Is Nothing = False AndAlso vCallBack.Notify(1001, enuSAFNotifies.SAFN_SetProgressValue, "", Nothing) = False Then
            GoTo CancelMakeReport
          End If
          'Temp12
          'Red15
          mSAFConnect.ExecuteSQL("UPDATE TR" & vbCrLf &
                                      "SET L2V7=0, L2V8=0, L2V13=0, L2V14=0" & vbCrLf &
                                      "from " & sTmpWPTSMIncome & " TR" & vbCrLf &
                                      "WHERE NOT EXISTS (" & vbCrLf &
                                      vbTab & vbTab & "SELECT T2.*" & vbCrLf &
                                      vbTab & vbTab & "FROM (SELECT MIN(L2V11) AS TaxPercent, IDWRPerson, IDWROECD FROM " & sTmpWPTSMIncome & " GROUP BY IDWRPerson, IDWROECD) T2" & vbCrLf &
                                      vbTab & vbTab & "WHERE TR.L2V11=T2.TaxPercent AND TR.IDWRPerson=T2.IDWRPerson AND TR.IDWROECD=T2.IDWROECD)", SQLExecuteEnum.SAFS_SEXECUTEIMMEDIATE)
          ' The next insert writes the non-resident rows, rounding each value to the chosen
          ' precision before summing, and grouping per person, IDWROECD and percent plus the
          ' ordering column.
          If vCallBack Is Nothing = False AndAlso vCallBack.Notify(1001, enuSAFNotifies.SAFN_SetProgressValue, "", Nothing) = False Then
            GoTo CancelMakeReport
          End If
          'Red15
          '3.2.2.1????????? ????? ?????, ?? ???????? ?????????? ?? ?????? ???????  - ?? ???????? ????? ???????? ??????, ?????????? ??-? ???????
          mSAFConnect.ExecuteSQL("INSERT INTO WPTaxReturnRow (IDWPTSM, IDWRPerson, IDWROECD" & vbCrLf &
                                      vbTab & ", L2V7, L2V8, L2V9, L2V10, L2V11, L2V13, L2V14)" & vbCrLf &
                                      "SELECT " & CStr(vRS.Field("ID")) & ", T.IDWRPerson, T.IDWROECD" & vbCrLf &
                                      vbTab & ", SUM(round(T.L2V7," & sPrecision & ")), SUM(round(T.L2V8," & sPrecision & "))" &
                                      ", SUM(round(T.L2V9," & sPrecision & ")), SUM(round(T.L2V10," & sPrecision & ")), round(T.L2V11," & sPrecision & ")" &
                                      ", SUM(round(T.L2V13," & sPrecision & ")), SUM(round(T.L2V14," & sPrecision & "))" & vbCrLf &
                                      "FROM " & sTmpWPTSMIncome & " T INNER JOIN WRPerson P ON P.ID=T.IDWRPerson" & vbCrLf &
                                      vbTab & "INNER JOIN EREmployee E ON E.ID=P.IDEREmployee" & vbCrLf &
                                      "GROUP BY T.IDWRPerson, T.IDWROECD, T.L2V11" & sSelect & vbCrLf & sTmp, SQLExecuteEnum.SAFS_SEXECUTEIMMEDIATE)
          If vCallBack Is Nothing = False AndAlso vCallBack.Notify(1001, enuSAFNotifies.SAFN_SetProgressValue, "", Nothing) = False Then
            GoTo CancelMakeReport
          End If
          ' Returns the processed record's ID to the caller.
          ParamsValue(pParams, "ReturnID") = vRS.Field("ID")
        End With
        ' Records WPTaxReturnRow as the primary table of this export on the connection.
        mSAFConnect.Attributes(ISAFConnectAttributeEnum.SAFCA_LastExportPrimTable) = "WPTaxReturnRow"
        ' Set only after every step has succeeded. The code then falls through to the cleanup,
        ' which skips the error message.
        vWPTSM_OK = True
        vRet = True
    End Select
' Reached on success, on any runtime error, and when the record is missing or its dates are out of
' range.
ExitMakeReport:
    ' Cleanup errors are ignored so the callback is always told to leave progress mode.
    On Error Resume Next
    ' A name is still empty when the report stopped before that table was named, so no drop is
    ' attempted for it.
    If Trim(sTmpWPTSM) <> "" Then 'Temp15
      mSAFConnect.ExecuteSQL("IF OBJECT_ID (N'" & sTmpWPTSM & "', N'U') IS NOT NULL DROP TABLE " & sTmpWPTSM, SQLExecuteEnum.SAFS_SEXECUTEIMMEDIATE)
    End If
    If Trim(sTmpWPTSMIncome) <> "" Then 'Temp15
      mSAFConnect.ExecuteSQL("IF OBJECT_ID (N'" & sTmpWPTSMIncome & "', N'U') IS NOT NULL DROP TABLE " & sTmpWPTSMIncome, SQLExecuteEnum.SAFS_SEXECUTEIMMEDIATE)
    End If
    If vCallBack Is Nothing = False Then
      vCallBack.Notify(1001, enuSAFNotifies.SAFN_SetProgressValue, "", Nothing)
      ' Shows the translated report error for every path that did not reach the success flags.
      If vWPTSM_OK = False Then
        vCallBack.MsgBox(1001, mSAFConnect.Parent.Translate("Mes_ReportError", SAFLanguageEnum.SAFLNG_UINTERFACE, SAFLanguageEnum.SAFLNG_DATABASE), SAFMsgBoxStyle.SAFM_OK Or SAFMsgBoxStyle.SAFM_Exclamation, "", "", 0)
      End If
      vCallBack.Notify(1001, enuSAFNotifies.SAFN_NotifyDisplayMode, "", Nothing)
    End If
    Return vRet
' Reached only through a GoTo when the callback refuses a progress step. vRet is still False here
' because it is set True only at the end of the report path.
CancelMakeReport:
    ParamsValue(pParams, "Cancelled") = True
    Return vRet
  End Function

  ''' <summary>
  ''' Rebuilds a comma list as plain integers, dropping blank entries. Example: " 5, 08,,12" becomes
  ''' "5,8,12". A non-numeric entry makes CLng raise an error, which the caller's handler catches.
  ''' </summary>
  Private Function NumericIDList(ByVal pValue As String) As String
    Dim sResult As String = ""
    For Each sPart As String In Split(pValue, ",")
      If Trim(sPart) <> "" Then
        sResult = sResult & If(sResult = "", "", ",") & CStr(CLng(Trim(sPart)))
      End If
    Next
    Return sResult
  End Function

  ''' <summary>
  ''' Hook reached by name through Execute; it does nothing and returns Nothing.
  ''' </summary>
  Function AfterUpdate(ByRef pParams As ISAFParams)
    Return Nothing
  End Function

  ''' <summary>
  ''' Handles the two names this class knows and forwards every other name, with its params, to the
  ''' inner object.
  ''' </summary>
  Private Function Execute(ByVal name As String, Optional ByRef params As SAFParamsTypeLib.ISAFParams = Nothing, Optional ByVal pID As Integer = 0) As Object Implements ISAFObject.Execute
    If params Is Nothing Then
      ' When the caller passes no params, a fresh set is made. A non-zero pID is stored as "ID" at
      ' index "1", which is where MakeReport reads it.
      params = mSAFConnect.Parent.newISAFParams
      If pID <> 0 Then ParamsValue(params, "ID", "1") = pID
    End If
    Select Case name
      Case "AfterUpdate" : Return AfterUpdate(params)
      Case "MakeReport" : Return MakeReport(params)
      Case Else : Return mData.Execute(name, params, 0)
    End Select
  End Function

  ''' <summary>
  ''' Declares the record layout on the inner object, replacing any existing fields, and sets its
  ''' base query. Called once, when mData is first created.
  ''' </summary>
  Private Sub InitFields()
    Dim vFlds As ISAFFields
    vFlds = mData.Fields
    vFlds.Clear()
    Dim vFld As ISAFField
    ' ID is the key column, required, with a unique clustered index.
    vFld = vFlds.newField
    With vFld
      .Name = "ID"
      .FType = SAF.SAFTypeLibNET.SAFDataType.SAFDT_INTEGER
      .Attributes(ISAFFieldAttributeEnum.SAFFA_InKey) = True
      .Attributes(ISAFFieldAttributeEnum.SAFFA_Required) = True
      .IndexType = IndexTypeEnum.SAFSTATIC_UNIQUE_CLUSTERED_INDEX
    End With
    vFlds.Add(vFld)

    vFld = vFlds.newField
    With vFld
      .Name = "SYS_FLAGS"
      .FType = SAF.SAFTypeLibNET.SAFDataType.SAFDT_BYTE
      .Attributes(ISAFFieldAttributeEnum.SAFFA_Required) = True
    End With
    vFlds.Add(vFld)

    vFld = vFlds.newField
    With vFld
      .Name = "AGENT"
      .FType = SAF.SAFTypeLibNET.SAFDataType.SAFDT_WSTR
      .Size = 127
      .Attributes(ISAFFieldAttributeEnum.SAFFA_ZeroLengthAllowed) = True
      .Attributes(ISAFFieldAttributeEnum.SAFFA_NotNull) = True
    End With
    vFlds.Add(vFld)

    vFld = vFlds.newField
    With vFld
      .Name = "AGENTDOCUMENT"
      .FType = SAF.SAFTypeLibNET.SAFDataType.SAFDT_WSTR
      .Size = 127
      .Attributes(ISAFFieldAttributeEnum.SAFFA_ZeroLengthAllowed) = True
      .Attributes(ISAFFieldAttributeEnum.SAFFA_NotNull) = True
    End With
    vFlds.Add(vFld)

    vFld = vFlds.newField
    With vFld
      .Name = "AGENTE_MAIL"
      .FType = SAF.SAFTypeLibNET.SAFDataType.SAFDT_WSTR
      .Size = 127
      .Attributes(ISAFFieldAttributeEnum.SAFFA_ZeroLengthAllowed) = True
      .Attributes(ISAFFieldAttributeEnum.SAFFA_NotNull) = True
    End With
    vFlds.Add(vFld)

    vFld = vFlds.newField
    With vFld
      .Name = "AGENTID"
      .FType = SAF.SAFTypeLibNET.SAFDataType.SAFDT_WSTR
      .Size = 127
      .Attributes(ISAFFieldAttributeEnum.SAFFA_ZeroLengthAllowed) = True
      .Attributes(ISAFFieldAttributeEnum.SAFFA_NotNull) = True
    End With
    vFlds.Add(vFld)

    vFld = vFlds.newField
    With vFld
      .Name = "AGENTPHONE"
      .FType = SAF.SAFTypeLibNET.SAFDataType.SAFDT_WSTR
      .Size = 127
      .Attributes(ISAFFieldAttributeEnum.SAFFA_ZeroLengthAllowed) = True
      .Attributes(ISAFFieldAttributeEnum.SAFFA_NotNull) = True
    End With
    vFlds.Add(vFld)

    ' BEGINDATE and ENDDATE bound the report period read by MakeReport. IsValid separately
    ' requires ENDDATE to be non-empty.
    vFld = vFlds.newField
    With vFld
      .Name = "BEGINDATE"
      .FType = SAF.SAFTypeLibNET.SAFDataType.SAFDT_DATE
      .Attributes(ISAFFieldAttributeEnum.SAFFA_NotNull) = True
    End With
    vFlds.Add(vFld)

    vFld = vFlds.newField
    With vFld
      .Name = "CHIEF"
      .FType = SAF.SAFTypeLibNET.SAFDataType.SAFDT_WSTR
      .Size = 127
      .Attributes(ISAFFieldAttributeEnum.SAFFA_ZeroLengthAllowed) = True
      .Attributes(ISAFFieldAttributeEnum.SAFFA_NotNull) = True
    End With
    vFlds.Add(vFld)

    vFld = vFlds.newField
    With vFld
      .Name = "E_MAIL"
      .FType = SAF.SAFTypeLibNET.SAFDataType.SAFDT_WSTR
      .Size = 127
      .Attributes(ISAFFieldAttributeEnum.SAFFA_ZeroLengthAllowed) = True
      .Attributes(ISAFFieldAttributeEnum.SAFFA_NotNull) = True
    End With
    vFlds.Add(vFld)

    vFld = vFlds.newField
    With vFld
      .Name = "EMPORDER"
      .FType = SAF.SAFTypeLibNET.SAFDataType.SAFDT_WSTR
      .Size = 127
      .Attributes(ISAFFieldAttributeEnum.SAFFA_ZeroLengthAllowed) = True
      .Attributes(ISAFFieldAttributeEnum.SAFFA_NotNull) = True
    End With
    vFlds.Add(vFld)

    vFld = vFlds.newField
    With vFld
      .Name = "ENDDATE"
      .FType = SAF.SAFTypeLibNET.SAFDataType.SAFDT_DATE
      .Attributes(ISAFFieldAttributeEnum.SAFFA_NotNull) = True
    End With
    vFlds.Add(vFld)

    vFld = vFlds.newField
    With vFld
      .Name = "PHONE"
      .FType = SAF.SAFTypeLibNET.SAFDataType.SAFDT_WSTR
      .Size = 127
      .Attributes(ISAFFieldAttributeEnum.SAFFA_ZeroLengthAllowed) = True
      .Attributes(ISAFFieldAttributeEnum.SAFFA_NotNull) = True
    End With
    vFlds.Add(vFld)

    vFld = vFlds.newField
    With vFld
      .Name = "WORKER"
      .FType = SAF.SAFTypeLibNET.SAFDataType.SAFDT_WSTR
      .Size = 127
      .Attributes(ISAFFieldAttributeEnum.SAFFA_ZeroLengthAllowed) = True
      .Attributes(ISAFFieldAttributeEnum.SAFFA_NotNull) = True
    End With
    vFlds.Add(vFld)

    ' Comma-separated person IDs. When non-blank, MakeReport limits the report to these persons.
    vFld = vFlds.newField
    With vFld
      .Name = "WRPERSONIDS"
      .FType = SAF.SAFTypeLibNET.SAFDataType.SAFDT_MEMO
      .Attributes(ISAFFieldAttributeEnum.SAFFA_NotNull) = True
    End With
    vFlds.Add(vFld)

    ' The SAFUSER link below resolves through this column.
    vFld = vFlds.newField
    With vFld
      .Name = "IDSAFUSER"
      .FType = SAF.SAFTypeLibNET.SAFDataType.SAFDT_INTEGER
      .Attributes(ISAFFieldAttributeEnum.SAFFA_Required) = True
      .Attributes(ISAFFieldAttributeEnum.SAFFA_Protected) = True
    End With
    vFlds.Add(vFld)

    ' IDSAFShortCut and IDSAFForms each get their own unique index.
    vFld = vFlds.newField
    With vFld
      .Name = "IDSAFShortCut"
      .FType = SAF.SAFTypeLibNET.SAFDataType.SAFDT_INTEGER
      .Attributes(ISAFFieldAttributeEnum.SAFFA_Required) = True
      .Attributes(ISAFFieldAttributeEnum.SAFFA_Protected) = True
      .IndexType = IndexTypeEnum.SAFSTATIC_UNIQUE_INDEX
    End With
    vFlds.Add(vFld)

    vFld = vFlds.newField
    With vFld
      .Name = "IDSAFForms"
      .FType = SAF.SAFTypeLibNET.SAFDataType.SAFDT_INTEGER
      .Attributes(ISAFFieldAttributeEnum.SAFFA_Required) = True
      .Attributes(ISAFFieldAttributeEnum.SAFFA_Protected) = True
      .IndexType = IndexTypeEnum.SAFSTATIC_UNIQUE_INDEX
    End With
    vFlds.Add(vFld)

    vFld = vFlds.newField
    With vFld
      .Name = "CurrencyMode"
      .FType = SAF.SAFTypeLibNET.SAFDataType.SAFDT_WSTR
      .Size = 10
      .Attributes(ISAFFieldAttributeEnum.SAFFA_NotNull) = True
    End With
    vFlds.Add(vFld)

    ' Link to the SAFUSER table, resolved by matching its ID to this record's IDSAFUSER.
    vFld = vFlds.newField
    With vFld
      .Name = "SAFUSER"
      .FType = SAF.SAFTypeLibNET.SAFDataType.SAFDT_OBJECT
      .LinkObject = "SAFUSER"
      .LinkAttributes = LinkAttributeEnum.SAFLA_Table
      .LinkQuery = "ID=<?>"
      With .LinkProperty
        .Name = "ID"
        .Value = "IDSAFUSER"
      End With
    End With
    vFlds.Add(vFld)

    ' Collection of WPTaxReturnRow rows whose IDWPTSM equals this record's ID. These are the rows
    ' MakeReport deletes and refills.
    vFld = vFlds.newField
    With vFld
      .Name = "WPTAXRETURNROW"
      .FType = SAF.SAFTypeLibNET.SAFDataType.SAFDT_OBJECT
      .LinkObject = "WPTAXRETURNROW"
      .LinkAttributes = LinkAttributeEnum.SAFLA_ClusteredRecords Or LinkAttributeEnum.SAFLA_CollectionLink
      .LinkQuery = "IDWPTSM=<?>"
      With .LinkProperty
        .Name = "IDWPTSM"
        .Value = "ID"
      End With
    End With
    vFlds.Add(vFld)

    mData.Query = "SELECT * FROM WPTSM"
  End Sub

  ''' <summary>
  ''' Fixed type name reported to the framework.
  ''' </summary>
  Private ReadOnly Property SAFType() As String Implements SAF.SAFTypeLibNET.ISAFObject.SAFType
    Get
      Return "WPTSM"
    End Get
  End Property

  Private Function Init() As Boolean Implements SAF.SAFTypeLibNET.ISAFObject.Init
    Init = mData.Init
  End Function

  Private Function AddNew() As Boolean Implements SAF.SAFTypeLibNET.ISAFObject.AddNew
    AddNew = mData.AddNew
  End Function

  ''' <summary>
  ''' CheckIDFields runs on the inner object before the save is forwarded.
  ''' </summary>
  Private Function Update() As Boolean Implements SAF.SAFTypeLibNET.ISAFObject.Update
    CheckIDFields(mData)
    Update = mData.Update
  End Function

  Private Function CancelUpdate() As Boolean Implements SAF.SAFTypeLibNET.ISAFObject.CancelUpdate
    CancelUpdate = mData.CancelUpdate
  End Function

  Private Function Delete() As Boolean Implements SAF.SAFTypeLibNET.ISAFObject.Delete
    Delete = mData.Delete
  End Function

  Private Function Move(ByVal off As Integer, Optional ByVal start As Object = Nothing) As Boolean Implements SAF.SAFTypeLibNET.ISAFObject.Move
    Move = mData.Move(off, start)
  End Function

  Private Function FirstRec() As Boolean Implements SAF.SAFTypeLibNET.ISAFObject.FirstRec
    FirstRec = mData.FirstRec
  End Function

  Private Function LastRec() As Boolean Implements SAF.SAFTypeLibNET.ISAFObject.LastRec
    LastRec = mData.LastRec
  End Function

  Private Function PrevRec() As Boolean Implements SAF.SAFTypeLibNET.ISAFObject.PrevRec
    PrevRec = mData.PrevRec
  End Function

  Private Function NextRec() As Boolean Implements SAF.SAFTypeLibNET.ISAFObject.NextRec
    NextRec = mData.NextRec
  End Function

  Private ReadOnly Property Count() As Integer Implements SAF.SAFTypeLibNET.ISAFObject.Count
    Get
      Count = mData.Count
    End Get
  End Property

  Private Function Requery(Optional ByVal memberQuery As Boolean = True, Optional ByVal deep As Boolean = False, Optional ByVal localQuery As Boolean = False) As Boolean Implements SAF.SAFTypeLibNET.ISAFObject.Requery
    Requery = mData.Requery(memberQuery, deep, localQuery)
  End Function

  Private Function Find(ByVal vFind As String, Optional ByVal direction As SAF.SAFTypeLibNET.SAFFindDirectionEnum = SAFFindDirectionEnum.SAFD_up) As Boolean Implements SAF.SAFTypeLibNET.ISAFObject.Find
    Find = mData.Find(vFind, direction)
  End Function

  Private Function ChangeStructure(ByVal newFields As SAF.SAFTypeLibNET.ISAFFields) As Boolean Implements SAF.SAFTypeLibNET.ISAFObject.ChangeStructure
    ChangeStructure = mData.ChangeStructure(newFields)
  End Function

  Private ReadOnly Property LinkProperty() As SAF.SAFTypeLibNET.ISAFProperty Implements SAF.SAFTypeLibNET.ISAFObject.LinkProperty
    Get
      LinkProperty = mData.LinkProperty
    End Get
  End Property

  Private Function GetRows(Optional ByVal rows As Integer = -1, Optional ByVal start As Object = Nothing, Optional ByVal fields As Object = Nothing, Optional ByVal includeBookmarks As Boolean = True) As Object Implements SAF.SAFTypeLibNET.ISAFObject.GetRows
    GetRows = mData.GetRows(rows, start, fields, includeBookmarks)
  End Function

  Private ReadOnly Property Fields() As SAF.SAFTypeLibNET.ISAFFields Implements SAF.SAFTypeLibNET.ISAFObject.Fields
    Get
      Fields = mData.Fields
    End Get
  End Property

  ''' <summary>
  ''' Routes the interface's let form through the Field property so both setters share one path.
  ''' </summary>
  Private Sub ISAFObject_let_Field(ByVal pIndex As String, ByVal pValue As Object) Implements SAF.SAFTypeLibNET.ISAFObject.let_Field
    ISAFObject_Field(pIndex) = pValue
  End Sub

  Private Property ISAFObject_Field(ByVal pIndex As String) As Object Implements SAF.SAFTypeLibNET.ISAFObject.Field
    Get
      Return mData.Field(pIndex)
    End Get
    Set(ByVal Value As Object)
      ' Non-string reference values use a property set on the inner object, and other values go
      ' through let_Field. A dotted name writes into a linked object instead.
      If IsReference(Value) AndAlso TypeOf Value IsNot String Then
        mData.Field(pIndex) = Value
      Else
        ' Example: "WPTAXRETURNROW.L1V4" has its dot at position 15, so the value is written to
        ' field "L1V4" of the object held in field "WPTAXRETURNROW". The Grid attribute is
        ' switched on first.
        If InStr(1, pIndex, ".", CompareMethod.Binary) > 0 Then
          mData.let_Attributes(ISAFObjectAttributeEnum.SAFOA_Grid, True)
          Dim sType As Integer = InStr(1, pIndex, ".", CompareMethod.Binary)
          Dim vRR As ISAFObject
          vRR = mData.Field(Left(pIndex, sType - 1))
          vRR.Field(Mid(pIndex, sType + 1)) = Value
        Else
          mData.let_Field(pIndex, Value)
        End If
      End If
    End Set
  End Property

  Private Property Order() As String Implements SAF.SAFTypeLibNET.ISAFObject.Order
    Get
      Order = mData.Order
    End Get
    Set(ByVal Value As String)
      mData.Order = Value
    End Set
  End Property

  Private Property Filter() As String Implements SAF.SAFTypeLibNET.ISAFObject.Filter
    Get
      Filter = mData.Filter
    End Get
    Set(ByVal Value As String)
      mData.Filter = Value
    End Set
  End Property

  Private Property Query() As String Implements SAF.SAFTypeLibNET.ISAFObject.Query
    Get
      Query = mData.Query
    End Get
    Set(ByVal Value As String)
      mData.Query = Value
    End Set
  End Property

  Private ReadOnly Property BOF() As Boolean Implements SAF.SAFTypeLibNET.ISAFObject.BOF
    Get
      BOF = mData.BOF
    End Get
  End Property

  Private ReadOnly Property EOF() As Boolean Implements SAF.SAFTypeLibNET.ISAFObject.EOF
    Get
      EOF = mData.EOF
    End Get
  End Property

  Private Property Bookmark() As Object Implements SAF.SAFTypeLibNET.ISAFObject.Bookmark
    Get
      Bookmark = mData.Bookmark
    End Get
    Set(ByVal Value As Object)
      mData.Bookmark = Value
    End Set
  End Property

  Private Sub ISAFObject_let_Attributes(ByVal pIndex As SAF.SAFTypeLibNET.ISAFObjectAttributeEnum, ByVal pValue As Object) Implements SAF.SAFTypeLibNET.ISAFObject.let_Attributes
    ISAFObject_Attributes(pIndex) = pValue
  End Sub

  ''' <summary>
  ''' Answers a few attributes locally and forwards the rest to the inner object.
  ''' </summary>
  Private Property ISAFObject_Attributes(ByVal index As ISAFObjectAttributeEnum) As Object Implements SAF.SAFTypeLibNET.ISAFObject.Attributes
    Get
      Select Case index
        Case ISAFObjectAttributeEnum.SAFOA_UserDefinedAttributes
          ' Tells the framework that ID is both the clustered and the primary column.
          Dim vParams As ISAFParams = mSAFConnect.Parent.newISAFParams
          ParamsValue(vParams, "Clustered") = "ID"
          ParamsValue(vParams, "Primary") = "ID"
          Return vParams
        Case ISAFObjectAttributeEnum.SAFOA_InvalidLinks
          ' A single row of three entries: linked table, linking column, and False.
          Dim vLinks(0, 2)
          vLinks(0, 0) = "WPTaxReturnRow"
          vLinks(0, 1) = "IDWPTSM"
          vLinks(0, 2) = False
          Return vLinks
        Case ISAFObjectAttributeEnum.SAFOA_ErrorDescription
          Return mErrorDescription
        Case ISAFObjectAttributeEnum.SAFOA_DataSensitives
          Return False
        Case ISAFObjectAttributeEnum.SAFOA_DisableClusterContainer
          Return False
        Case ISAFObjectAttributeEnum.SAFOA_WebMainOpt
          Return 3147
        Case Else
          Return mData.Attributes(index)
      End Select
    End Get
    Set(ByVal Value As Object)
      ' Same reference-versus-value split as the Field setter.
      If IsReference(Value) AndAlso TypeOf Value IsNot String Then
        mData.Attributes(index) = Value
      Else
        mData.let_Attributes(index, Value)
      End If
    End Set
  End Property

  Private Property Tag() As Object Implements SAF.SAFTypeLibNET.ISAFObject.Tag
    Get
      Tag = mData.Tag
    End Get
    Set(ByVal Value As Object)
      mData.Tag = Value
    End Set
  End Property

  ''' <summary>
  ''' The first assignment creates mData, sets this object as its parent, hands it the connection
  ''' and declares the fields. Later assignments replace only mSAFConnect, and the inner object
  ''' keeps the connection it was given first.
  ''' </summary>
  Private Property SAFConnect() As SAF.SAFTypeLibNET.ISAFConnect Implements SAF.SAFTypeLibNET.ISAFObject.SAFConnect
    Get
      SAFConnect = mSAFConnect
    End Get
    Set(ByVal Value As SAF.SAFTypeLibNET.ISAFConnect)
      mSAFConnect = Value
      If mData Is Nothing Then
        mData = mSAFConnect.GetISAFObjectImpl
        mData.Parent = Me
        mData.SAFConnect = mSAFConnect
        InitFields()
      End If
    End Set
  End Property

  ''' <summary>
  ''' Kept only for the interface; this class never reads mParent itself.
  ''' </summary>
  Private Property Parent() As SAF.SAFTypeLibNET.ISAFObject Implements SAF.SAFTypeLibNET.ISAFObject.Parent
    Get
      Return mParent
    End Get
    Set(ByVal Value As SAF.SAFTypeLibNET.ISAFObject)
      mParent = Value
    End Set
  End Property
End Class
