Option Compare Text

Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.ServFunctions
Imports Mellaria.SAF.SAFTypeLibNET

Partial Public Class WDHoldback
    Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject

    ''' <summary>
    ''' Builds or refreshes a WDPayout from the WDHoldback named by the "ID" parameter, links the
    ''' two in GDocRel, and copies the header and rows. Every failure jumps to EndOfFunc, which
    ''' reports strErr through the callback. On success it writes "TargetID" and "ReturnID" into
    ''' pParams. The function assigns no return value, so it returns Nothing.
    ''' </summary>
    Public Function CreateWDPayout(ByRef pParams As SAFParamsTypeLib.ISAFParams)
        Dim strErr As String = "", fX As Boolean, Cbk As SAF.SAFTypeLibNET.ISAFCallback = Nothing, rsX As SAF.SAFTypeLibNET.ISAFObject
        On Error GoTo EndOfFunc
        ' intWDHoldbackID receives the IDNextDoc of an existing committed link and stays 0 when
        ' there is none. That value alone chooses between creating a new payout and overwriting an
        ' old one.
        Dim intSessionID As Integer, intID As Integer, intWDHoldbackID As Integer, intUserID As Integer = mSAFConnect.UserID, intIDWDPayout As Integer
        Dim dtFromDate As Date, dtToDate As Date, dtDocDate As Date, objWDPayout As SAF.SAFTypeLibNET.ISAFObject, pParam As ISAFParams
        Dim fKillWDPayout As Boolean
        Dim fPartialPayout As Boolean, Filter As String, intIDWDPayoutDocType As Integer, intIDWDPayoutDocSeries As Integer
        If pParams.Exists("CallBack") Then
            Cbk = SAFServFunctions.ParamsValue(pParams, "CallBack")
        End If
        Randomize()
        'Fiksēts ID, kurš bija jāpievieno PrevDocName izsaukumiem, tālāk tiek ID pievienots GDocRel tabulai, kura nodrošina dzēšanas plūsmas.
        intSessionID = "9" & Format(Int((99999 * Rnd()) + 1), "00000")
        intID = CInt(SAFServFunctions.ParamsValue(pParams, "ID", 1))
        If intID <> 0 Then
            ' Only committed links (SessionID=0) from this holdback to a WDPayout are looked up.
            rsX = mSAFConnect.Parent.InitObject("SELECT IDNextDoc FROM GDocRel" & vbNewLine & "WHERE IDPrevDoc=" & intID & " AND SessionID=0 AND PrevDocName=N'WDHoldback' AND NextDocName=N'WDPayout'")
            If rsX.EOF Then
                ' With no link yet, a placeholder row holding only IDPrevDoc is tagged with the
                ' session. Its IDNextDoc is filled in once the payout has an ID. If the call fails
                ' before then, the cleanup deletes it.
                mSAFConnect.ExecuteSQL("INSERT INTO GDocRel (SessionID, IDPrevDoc, PrevDocName, NextDocName)" & vbNewLine & "VALUES (" & intSessionID & ", " & intID & ", 'WDHoldback', 'WDPayout')")
            ElseIf rsX.Count = 1 Then
                intWDHoldbackID = CInt(rsX.Field("IDNextDoc"))
                ' Every GDocRel row that points at that payout is re-tagged, so the later
                ' IDNextDoc update for this session finds it.
                mSAFConnect.ExecuteSQL("UPDATE GDocRel SET SessionID=" & intSessionID & " WHERE IDNextDoc=" & intWDHoldbackID)
            Else
                ' With more than one link, strErr is still empty, so the generic Err_CreateDoc
                ' message is shown.
                GoTo EndOfFunc
            End If
            rsX = Nothing
        End If

        ' Both user options must be nonzero even when the holdback carries its own type and
        ' series, because the check runs before the holdback is read.
        intIDWDPayoutDocType = CInt(mSAFConnect.GetUserOption(intUserID, "WDPayout", "GRDocType", 0, False))
        intIDWDPayoutDocSeries = CInt(mSAFConnect.GetUserOption(intUserID, "WDPayout", "GRDocSeries", 0, False))
        If intIDWDPayoutDocType = 0 Then
            strErr = mSAFConnect.Parent.Translate("WDPayout") & " - " & mSAFConnect.Parent.Translate("Err_DocTypeMissing")
            GoTo EndOfFunc
        ElseIf intIDWDPayoutDocSeries = 0 Then
            strErr = mSAFConnect.Parent.Translate("WDPayout") & " - " & mSAFConnect.Parent.Translate("Err_DocSeriesMissing")
            GoTo EndOfFunc
        End If
        rsX = mSAFConnect.Parent.InitObject("SELECT D.PartialPayout, D.BeginDate, D.EndDate, D.PayoutDate, D.IDInterimAccount, D.IDExpenseAccount, D.ExchangeRate, D.ExchangeRateRef" & _
            ", D.ApproxDifference, D.ApproxDifferenceBase, D.ApproxDifferenceRef, D.TaxAmount, D.TaxAmountBase, D.TaxAmountRef" & _
            ", D.Explanation, D.Description, D.IsApproximated, D.IDGRProject, D.IDGRDepartment, D.IDWRPerson, D.WRPersonIDs, D.IDEREmployee, D.IDPartner, D.IDGRCurrency, D.IDOwner, D.IDBRAccount" & _
            ", D.IDWorker, D.IDGRCompany, D.IDGRTax, D.IDPayoutDocType, D.IDPayoutDocSeries, D.SourceDocNo, D.IDGDContract, D.IDDRStore" & _
            ", D.WRPayHoldbackIDs, D.WRPayHoldbackCatIDs, D.WRPersonIDs, D.EREmployeeCatIDs" & _
            ", D.IDGARegister1, D.IDGARegister2, D.IDGARegister3, D.IDGARegister4, D.IDGARegister5, D.IDGBRegister1, D.IDGBRegister2, D.IDGBRegister3, D.IDGBRegister4, D.IDGBRegister5" & _
            " FROM WDHoldback D WHERE D.ID=" & intID)
        ' The source must be exactly one row. Both an empty result and more than one row give
        ' Err_ReadSource.
        If rsX.EOF Then
            strErr = mSAFConnect.Parent.Translate("Err_ReadSource")
            GoTo EndOfFunc
        ElseIf rsX.Count > 1 Then
            strErr = mSAFConnect.Parent.Translate("Err_ReadSource")
            GoTo EndOfFunc
        End If

        dtFromDate = rsX.Field("BeginDate")
        dtToDate = rsX.Field("EndDate")
        dtDocDate = rsX.Field("PayoutDate")
        ' These dates go into the payout header and also serve as fallbacks for the partial-payout
        ' dates.
        fPartialPayout = rsX.Field("PartialPayout")

        ' Each SAFSetStage notification advances the caller's progress display by one step.
        If Not (Cbk Is Nothing) Then
            Cbk.Notify(1001, SAFTypeLibNET.enuSAFNotifies.SAFSetStage, "")
            Cbk.Notify(1001, SAFTypeLibNET.enuSAFNotifies.SAFSetStage, "")
        End If
        '2. Sagatavo WDPayout Dokumentu ar Rindiņām
        If intWDHoldbackID = 0 Then
            ' The "0=1" filter opens an empty set, so AddNew starts a fresh record. The other
            ' branch opens the linked payout and overwrites its fields.
            objWDPayout = mSAFConnect.Parent.InitObject("WDPayout", , "0=1", , 4)
            objWDPayout.AddNew()
        Else
            objWDPayout = mSAFConnect.Parent.InitObject("WDPayout", , "ID=" & intWDHoldbackID, , 4)
            If objWDPayout.EOF Then
                strErr = mSAFConnect.Parent.Translate("Err_FindTarget")
                GoTo EndOfFunc
            End If
        End If

        With objWDPayout
            ' Logging stays off while the fields are written and is turned back on after the new
            ' ID is read.
            .Execute("DisableLogging")
            .Field("IDSAFUser") = intUserID
            ' The holdback's own type and series win. The user option is used only when the
            ' holdback's value is 0.
            If CInt(rsX.Field("IDPayoutDocType")) <> 0 Then .Field("IDGRDocType") = rsX.Field("IDPayoutDocType") Else .Field("IDGRDocType") = intIDWDPayoutDocType
            If CInt(rsX.Field("IDPayoutDocSeries")) <> 0 Then .Field("IDGRDocSeries") = rsX.Field("IDPayoutDocSeries") Else .Field("IDGRDocSeries") = intIDWDPayoutDocSeries
            .Field("BeginDate") = dtFromDate
            .Field("EndDate") = dtToDate
            .Field("IDInterimAccount") = rsX.Field("IDInterimAccount")
            .Field("IDExpenseAccount") = rsX.Field("IDExpenseAccount")
            ' DocDate and DealDate both take the holdback's PayoutDate.
            .Field("DocDate") = dtDocDate
            .Field("DealDate") = dtDocDate
            .Field("ApproxDifference") = rsX.Field("ApproxDifference")
            .Field("TaxAmount") = rsX.Field("TaxAmount")
            .Field("Explanation") = rsX.Field("Explanation")
            .Field("Description") = rsX.Field("Description")
            .Field("IsApproximated") = rsX.Field("IsApproximated")
            .Field("IDGRProject") = rsX.Field("IDGRProject")
            .Field("IDGRDepartment") = rsX.Field("IDGRDepartment")
            .Field("IDEREmployee") = rsX.Field("IDEREmployee")
            .Field("IDWRPerson") = rsX.Field("IDWRPerson")
            .Field("WRPersonIDs") = rsX.Field("WRPersonIDs")
            .Field("IDPartner") = rsX.Field("IDPartner")
            .Field("IDOwner") = rsX.Field("IDOwner")
            .Field("IDBRAccount") = rsX.Field("IDBRAccount")
            .Field("IDWorker") = rsX.Field("IDWorker")
            .Field("IDGRCompany") = rsX.Field("IDGRCompany")
            .Field("IDGRTax") = rsX.Field("IDGRTax")
            .Field("IDGDContract") = rsX.Field("IDGDContract")
            .Field("IDDRStore") = rsX.Field("IDDRStore")
            .Field("WRPayHoldbackIDs") = rsX.Field("WRPayHoldbackIDs")
            .Field("WRPayHoldbackCatIDs") = rsX.Field("WRPayHoldbackCatIDs")
            .Field("WRPersonIDs") = rsX.Field("WRPersonIDs")
            .Field("EREmployeeCatIDs") = rsX.Field("EREmployeeCatIDs")
            .Field("IDGARegister1") = rsX.Field("IDGARegister1")
            .Field("IDGARegister2") = rsX.Field("IDGARegister2")
            .Field("IDGARegister3") = rsX.Field("IDGARegister3")
            .Field("IDGARegister4") = rsX.Field("IDGARegister4")
            .Field("IDGARegister5") = rsX.Field("IDGARegister5")
            .Field("IDGBRegister1") = rsX.Field("IDGBRegister1")
            .Field("IDGBRegister2") = rsX.Field("IDGBRegister2")
            .Field("IDGBRegister3") = rsX.Field("IDGBRegister3")
            .Field("IDGBRegister4") = rsX.Field("IDGBRegister4")
            .Field("IDGBRegister5") = rsX.Field("IDGBRegister5")
            ' Update runs first, and IsValid is then checked. When it fails, the message adds the
            ' object's attribute text to Err_CreateDoc.
            .Update()
            If Not .IsValid Then
                strErr = mSAFConnect.Parent.Translate("Err_CreateDoc") & vbNewLine & CStr(.Attributes(37))
                GoTo EndOfFunc
            End If
            ' This ID feeds the GDocRel link, the row insert or row generation, and AfterUpdate.
            intIDWDPayout = CInt(.Field("ID"))
            .Execute("EnableLogging")
        End With
        rsX = Nothing
        If Not (Cbk Is Nothing) Then
            Cbk.Notify(1001, SAFTypeLibNET.enuSAFNotifies.SAFSetStage, "")
            Cbk.Notify(1001, SAFTypeLibNET.enuSAFNotifies.SAFSetStage, "")
        End If

        ' This completes this session's link rows by pointing them at the saved payout.
        mSAFConnect.ExecuteSQL("UPDATE GDocRel SET IDNextDoc=" & intIDWDPayout & " WHERE IDPrevDoc=" & intID & " AND SessionID=" & intSessionID, SAFTypeLibNET.SQLExecuteEnum.SAFSQLGDocRelTables)
        If Not (Cbk Is Nothing) Then Cbk.Notify(1001, SAFTypeLibNET.enuSAFNotifies.SAFSetStage, "")

        '3. Radām WDPayoutRows
        If intWDHoldbackID <> 0 Then mSAFConnect.ExecuteSQL("DELETE FROM WDocumentRow WHERE IDWDocument=" & intWDHoldbackID)
        If fPartialPayout = True Then
            ' The caller's document filter is extended so that rows flagged NoPayout are excluded.
            Filter = CStr(SAFServFunctions.ParamsValue(pParams, "DocumentFilter")) & " AND R.NoPayout=0"
            ' Each parameter date is used when it is on or after 1/1/1900; otherwise the
            ' holdback's date is used. For example, a BeginDate parameter in 1899 falls back to
            ' dtFromDate. Any text this returns stays in strErr and is shown at the end.
            strErr = CreateHoldbackRows(intIDWDPayout, Cbk, _
            If(CDate(SAFServFunctions.ParamsValue(pParams, "BeginDate")) >= #1/1/1900#, CDate(SAFServFunctions.ParamsValue(pParams, "BeginDate")), dtFromDate), _
            If(CDate(SAFServFunctions.ParamsValue(pParams, "EndDate")) >= #1/1/1900#, CDate(SAFServFunctions.ParamsValue(pParams, "EndDate")), dtToDate), _
            If(CDate(SAFServFunctions.ParamsValue(pParams, "PayoutDate")) >= #1/1/1900#, CDate(SAFServFunctions.ParamsValue(pParams, "PayoutDate")), dtDocDate), _
            "WDPayout", Filter, _
            SAFServFunctions.ParamsValue(pParams, "PersonFilter"), CDec(SAFServFunctions.ParamsValue(pParams, "FixedAmount")), CDec(SAFServFunctions.ParamsValue(pParams, "FixedQuantity")), CBool(SAFServFunctions.ParamsValue(pParams, "IsTaxFreeIncome")), CBool(SAFServFunctions.ParamsValue(pParams, "FromSourceDoc")))
            rsX = mSAFConnect.Parent.InitObject("SELECT ID FROM WDocumentRow WHERE IDWDocument=" & intIDWDPayout)
            ' When no rows were generated, the payout's GDocument row is deleted. fKillWDPayout
            ' then skips AfterUpdate, the audit entry and TargetID.
            If rsX.EOF Then
                mSAFConnect.ExecuteSQL("DELETE FROM GDocument WHERE ID=" & intIDWDPayout, SAFTypeLibNET.SQLExecuteEnum.SAFSQLGDocRelTables)
                fKillWDPayout = True
            End If
            rsX = Nothing
        Else
            ' In full payout, every row of the holdback is copied. Amount, AccountAmount and
            ' TaxFreeAmount are filled from their Base columns, so each of them equals its Base
            ' value.
            mSAFConnect.ExecuteSQL("INSERT INTO WDocumentRow (IDWDocument, DayCount, HourCount, Description, SortNo" & vbNewLine & _
            "   , Amount, AmountBase, AmountRef, AccountAmount, AccountAmountBase, AccountAmountRef, TaxFreeAmount, TaxFreeAmountBase, TaxFreeAmountRef" & vbNewLine & _
            "   , Quantity, BeginDate, EndDate" & vbNewLine & _
            "   , IDWRPerson, IDWRPayAccount, IDWRPayHoldback, IDWorker, IDGRDepartment, IDGRProject, IDGRArticle, IDGRCompany, IDDRStore, IDBRAccount" & vbNewLine & _
            "   , IDGARegister1, IDGARegister2, IDGARegister3, IDGARegister4, IDGARegister5, IDGBRegister1, IDGBRegister2, IDGBRegister3, IDGBRegister4, IDGBRegister5" & vbNewLine & _
            "   , IDInterimAccount, IDExpenseAccount, IDWRIncome, IDWROECD" & vbNewLine & _
            "   , TSDReasoning, TSDReasoningText, YearNum, MonthNum, IDVDVoucherRow, SentTS)" & vbNewLine & _
            "SELECT " & intIDWDPayout & ", DayCount, HourCount, Description, SortNo" & vbNewLine & _
            "   , AmountBase, AmountBase, AmountRef, AccountAmountBase, AccountAmountBase, AccountAmountRef, TaxFreeAmountBase, TaxFreeAmountBase, TaxFreeAmountRef" & vbNewLine & _
            "   , Quantity, BeginDate, EndDate" & vbNewLine & _
            "   , IDWRPerson, IDWRPayAccount, IDWRPayHoldback, IDWorker, IDGRDepartment, IDGRProject, IDGRArticle, IDGRCompany, IDDRStore, IDBRAccount" & vbNewLine & _
            "   , IDGARegister1, IDGARegister2, IDGARegister3, IDGARegister4, IDGARegister5, IDGBRegister1, IDGBRegister2, IDGBRegister3, IDGBRegister4, IDGBRegister5" & vbNewLine & _
            "   , IDInterimAccount, IDExpenseAccount, IDWRIncome, IDWROECD" & vbNewLine & _
            "   , TSDReasoning, TSDReasoningText, YearNum, MonthNum, IDVDVoucherRow, SentTS" & vbNewLine & _
            "FROM WDocumentRow" & vbNewLine & _
            "WHERE IDWDocument=" & intID, SAFTypeLibNET.SQLExecuteEnum.SAFSQLGDocRelTables)
        End If

        If Not (Cbk Is Nothing) Then Cbk.Notify(1001, SAFTypeLibNET.enuSAFNotifies.SAFSetStage, "")
        If fKillWDPayout = False Then
            With objWDPayout
                If .EOF Then
                    GoTo EndOfFunc
                End If
                ' AfterUpdate gets a fresh parameter set that marks the payout as created from a
                ' WDHoldback.
                pParam = mSAFConnect.Parent.newISAFParams
                SAFServFunctions.ParamsValue(pParam, "ID", 1) = .Field("ID")
                SAFServFunctions.ParamsValue(pParam, "IsCreated") = True
                SAFServFunctions.ParamsValue(pParam, "CreatedByWDHoldback") = True
                .Execute("AfterUpdate", pParam)
                ' An audit entry is written only when GetAudit returns 8 for WDPayout documents.
                If mSAFConnect.GetAudit(0, "Document", "WDPayout", 0, 8) = 8 Then
                    mSAFConnect.WriteLog(SAFTypeLibNET.LogActionEnum.SAFLogAudit, "WDPayout", .Field("ID"), "WDPayout Created/Updated (from: WDHoldback)", .Field("SourceDocNo"), CDate(.Field("DocDate")).ToOADate)
                End If
                ' TargetID is set only when the payout survived, which is not the case when it was
                ' deleted for having no rows.
                SAFServFunctions.ParamsValue(pParams, "TargetID", 1) = .Field("ID")
            End With
        End If
        objWDPayout = Nothing

        If Not (Cbk Is Nothing) Then
            Cbk.Notify(1001, SAFTypeLibNET.enuSAFNotifies.SAFSetStage, "")
            Cbk.Notify(1001, SAFTypeLibNET.enuSAFNotifies.SAFSetStage, "")
        End If

        ' ReturnID echoes the source holdback ID, not the payout's.
        SAFServFunctions.ParamsValue(pParams, "ReturnID") = SAFServFunctions.ParamsValue(pParams, "ID", 1)
        ' On success, this commits the session's links by resetting their tag to 0.
        mSAFConnect.ExecuteSQL("UPDATE GDocRel SET SessionID=0 WHERE SessionID=" & intSessionID)
        fX = True

EndOfFunc:
        ' Only this one error number passes its own description to the user. Any other runtime
        ' error ends with the generic message.
        If Err.Number = -2147220883 Then
            strErr = Err.Description
        End If
        ' From here on, errors are ignored so that the link cleanup and the callback always run.
        On Error Resume Next
        If fX = False And strErr = "" Then
            strErr = mSAFConnect.Parent.Translate("Err_CreateDoc")
        End If
        ' This deletes this session's incomplete link rows, such as a placeholder whose IDNextDoc
        ' was never set. The next statement commits whatever rows remain.
        mSAFConnect.ExecuteSQL("DELETE FROM GDocRel WHERE (IDPrevDoc IS NULL OR IDNextDoc IS NULL) AND SessionID=" & intSessionID)
        mSAFConnect.ExecuteSQL("UPDATE GDocRel SET SessionID=0 WHERE SessionID=" & intSessionID, SAFTypeLibNET.SQLExecuteEnum.SAFSQLGDocRelTables)

        rsX = Nothing
        objWDPayout = Nothing
        pParam = Nothing

        ' The callback receives a final stage step, the error text if there is one, and an empty
        ' status text.
        If Not (Cbk Is Nothing) Then
            Cbk.Notify(1001, SAFTypeLibNET.enuSAFNotifies.SAFSetStage, "")
            If strErr <> "" Then
                Cbk.MsgBox(1001, strErr, SAFMsgBoxStyle.SAFExclamation)
            End If
            Cbk.Notify(1001, SAFTypeLibNET.enuSAFNotifies.SAFSetText, "")
        End If
    End Function

End Class
