' Creates WDHoldback documents from a set of selected WDAccount documents, all of which must fall
' in one calendar month. The selected IDs go into a per-user SQL table, and later queries join to
' it to find the period, the payout date, the persons involved and any holdbacks already linked.
' An optional dialog settles the dates and two yes/no choices. The code then makes either one
' holdback per source document, reusing and emptying a linked one where it exists, or one per
' month, and passes each to the holdback object's own CreateWDHoldback for the row work. Every
' exit, whether it succeeds or fails, reaches the ErrorProcess label, which reports any message
' and closes the progress display through the callback.
Option Compare Text

Imports System.Math
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.ServFunctions

Partial Public Class WDAccount
    Implements ISAFObject, ISAFCallback

#Region "  Functions used for IDWRPerson documents  "

    'CreateWDHoldback
    'Create holdbacks for Account Documents (Benefit, LeaveAccount and Sick Leave)

#End Region

#Region "  CreateWDHoldback  "

    ''' <summary>
    ''' pParams supplies the source IDs under "ID", an optional "CallBack" for progress and dialogs,
    ''' and "NoUI". It receives "TargetID", the ReturnID of the last holdback processed.
    ''' </summary>
    Public Function CreateWDHoldback(ByRef pParams As SAFParamsTypeLib.ISAFParams) As Object

        Dim fMsg As String = ""
        ' hasError set to True means the exit is expected, either a cancel or normal completion,
        ' so the generic creation-failed message is not shown.
        Dim fErrorProcess As ISAFCallback = Nothing,
            hasError As Boolean = False

        On Error GoTo ErrorProcess

        Dim fInsertNew As Boolean
        Dim isTaxFreeIncome As Boolean
        Dim allPeriodDoc As Boolean
        Dim optTaxFreeIncome As Boolean
        Dim optAllPeriodDoc As Boolean
        Dim rowCount As Integer
        Dim qDoc As ISAFObject
        Dim fUserID As Integer = mSAFConnect.UserID
        If (pParams.Exists("CallBack")) Then fErrorProcess = ParamsValue(pParams, "CallBack")
        If Not fErrorProcess Is Nothing Then fErrorProcess.Notify(1001, enuSAFNotifies.SAFSetMaximum, "", 50)
        ' Counts relation chains three levels deep in WRPayHoldbackRel, where each
        ' IDNotCountHoldback points to a holdback that has its own IDNotCountHoldback. Any such
        ' chain stops the run before anything is written.
        Dim q As ISAFObject = mSAFConnect.Parent.InitObject("SELECT COUNT(REL.ID) AS C" & vbNewLine &
                                                            "FROM WRPayHoldbackRel REL" & vbNewLine &
                                                            vbTab & "INNER JOIN WRPayHoldbackRel REL2 ON REL.IDNotCountHoldback=REL2.IDWRPayHoldback" & vbNewLine &
                                                            vbTab & "INNER JOIN WRPayHoldbackRel REL3 ON REL2.IDNotCountHoldback=REL3.IDWRPayHoldback", "", "", "", SAFRecordSetType.SAFOpenStatic)
        If CInt(q.Field("c")) > 0 Then
            fMsg = mSAFConnect.Parent.Translate("Err_HoldbackRelations", SAFLanguageEnum.SAFBaseLanguage, SAFLanguageEnum.SAFUserLanguage)
            GoTo ErrorProcess
        End If
        q.Attributes(ISAFObjectAttributeEnum.SAFReleaseObject) = True : q = Nothing
        ' Adding the user ID to the table name keeps concurrent users from sharing the staging
        ' table.
        Dim fTable As String = "tmpWDAccountIDs_" & fUserID
        ' The table may be left over from an earlier run that ended early, so it is dropped first
        ' and any error from the drop is ignored.
        On Error Resume Next
        mSAFConnect.ExecuteSQL("IF OBJECT_ID (N'" & fTable & "', N'U') IS NOT NULL DROP TABLE " & fTable, SQLExecuteEnum.SAFExecute)
        On Error GoTo ErrorProcess
        mSAFConnect.ExecuteSQL("CREATE TABLE " & fTable & "(ID int, IDWDHoldback int)", SQLExecuteEnum.SAFExecute)
        For Each prl As ISAFParams In ParamsObject(pParams, "ID")
            Dim fID As Integer = ParamsValue(prl, "")
            ' Zero IDs are skipped. For each source document the staging row also stores the first
            ' GDocRel successor, which is the holdback already created from it, if any.
            If fID Then mSAFConnect.ExecuteSQL("INSERT INTO " & fTable & "(ID, IDWDHoldback)" & vbNewLine &
                                               "SELECT D.ID, (SELECT TOP 1 REL.IDNextDoc FROM GDocRel REL WHERE D.ID=REL.IDPrevDoc)" & vbNewLine &
                                               "FROM WDAccount D" & vbNewLine &
                                               "WHERE D.ID=" & fID, SQLExecuteEnum.SAFExecute)
        Next
        Dim fDateBegin As Date, fDateEnd As Date, fPayoutDate As Date, fDate As Date
        q = mSAFConnect.Parent.InitObject("SELECT COUNT(D.ID) AS C, MIN(D.DocDate) AS MnDate, MAX(D.DocDate) AS MxDate, MAX(D.PayoutDate) AS PDate" & vbNewLine &
                                          "FROM WDAccount D INNER JOIN " & fTable & " T ON D.ID=T.ID", "", "", "", SAFRecordSetType.SAFOpenDynamic)
        With q
            If .EOF Then
                fMsg = mSAFConnect.Parent.Translate("Err_NoHoldbackRows", SAFLanguageEnum.SAFBaseLanguage, SAFLanguageEnum.SAFUserLanguage)
                GoTo ErrorProcess
            End If
            rowCount = .Field("c")
            ' All documents must share a year and month. For example, documents dated the 5th and
            ' the 20th of a 30-day month give a BeginDate of the 1st and an EndDate of the 30th.
            If Year(.Field("MnDate")) = Year(.Field("MxDate")) And Month(.Field("MnDate")) = Month(.Field("MxDate")) Then
                fDateBegin = DateSerial(Year(.Field("MnDate")), Month(.Field("MnDate")), 1)
                ' EndDate is the first day of the following month minus one day, so month lengths
                ' and leap years need no special handling.
                fDateEnd = DateSerial(Year(CDate(.Field("MnDate")).AddMonths(1)), Month(CDate(.Field("MnDate")).AddMonths(1)), 1).AddDays(-1)
                fPayoutDate = .Field("pDate")
                fDate = .Field("MxDate")
            Else
                fMsg = mSAFConnect.Parent.Translate("Err_DiffMonthDate", SAFLanguageEnum.SAFBaseLanguage, SAFLanguageEnum.SAFUserLanguage)
                GoTo ErrorProcess
            End If
        End With
        q.Attributes(ISAFObjectAttributeEnum.SAFReleaseObject) = True : q = Nothing
        ' When the documents carry no payout date from 1900 on, the user option chooses one:
        ' "Current" gives the last day of the period, and anything else gives the next day, the
        ' first of the following month.
        If fPayoutDate < #1/1/1900# Then
            Dim pd As String = mSAFConnect.GetUserOption(fUserID, "WDHoldback", "PayoutDate", "Next", False)
            If pd = "Current" Then
                fPayoutDate = fDateEnd
            ElseIf fDateEnd > #1/1/1900# Then
                fPayoutDate = fDateEnd.AddDays(1)
            End If
        End If
        If Not fErrorProcess Is Nothing Then fErrorProcess.Notify(1001, enuSAFNotifies.SAFSetValue, "", Nothing)
        optTaxFreeIncome = mSAFConnect.GetUserOption(fUserID, "WDAccount.WDHoldback", "IsTaxFreeIncome", 1, False)
        optAllPeriodDoc = mSAFConnect.GetUserOption(fUserID, "WDAccount.WDHoldback", "AllPeriodDocuments", 0, False)

        Dim prI As ISAFParams = mSAFConnect.Parent.newISAFParams()
        ' The dialog is shown only when a callback exists and NoUI is not set. Otherwise tax-free
        ' income is on and allPeriodDoc keeps its default of False, which gives one holdback per
        ' month.
        If Not fErrorProcess Is Nothing And Not CBool(ParamsValue(pParams, "NoUI")) Then
            ParamsValue(prI, "DocDate") = fDate
            ParamsValue(prI, "DocDate", "DateFormat") = True
            ParamsValue(prI, "DocDate", "DefaultValue") = fDate
            ParamsValue(prI, "PayoutDate") = fPayoutDate
            ParamsValue(prI, "PayoutDate", "DateFormat") = True
            ParamsValue(prI, "PayoutDate", "DefaultValue") = fPayoutDate
            ParamsValue(prI, "BeginDate") = fDateBegin
            ParamsValue(prI, "BeginDate", "DateFormat") = True
            ParamsValue(prI, "BeginDate", "DefaultValue") = fDateBegin
            ParamsValue(prI, "EndDate") = fDateEnd
            ParamsValue(prI, "EndDate", "DateFormat") = True
            ParamsValue(prI, "EndDate", "DefaultValue") = fDateEnd
            ParamsValue(prI, "IsTaxFreeIncome") = New Object() {"Yes", "No"}
            If optTaxFreeIncome Then
                ParamsValue(prI, "IsTaxFreeIncome", "DefaultValue") = "Yes"
            Else
                ParamsValue(prI, "IsTaxFreeIncome", "DefaultValue") = "No"
            End If
            ParamsValue(prI, "IsTaxFreeIncome", "Translate") = True
            ParamsValue(prI, "AllPeriodDocuments") = New Object() {"Yes", "No"}
            ParamsValue(prI, "AllPeriodDocuments", "Translate") = True
            ' The dialog answer and the stored flag are inverse: "Yes" means grouping per month,
            ' and "No" means one holdback per source document. With several documents the dialog
            ' forces "No", so each document gets its own holdback.
            If rowCount > 1 Then
                ParamsValue(prI, "AllPeriodDocuments", "DefaultValue") = "No"
                ParamsValue(prI, "AllPeriodDocuments", "ReadOnly") = True
            ElseIf Not optAllPeriodDoc Then
                ParamsValue(prI, "AllPeriodDocuments", "DefaultValue") = "Yes"
            Else
                ' The stored option preselects per-document mode, and the period dates are locked
                ' in that case.
                ParamsValue(prI, "AllPeriodDocuments", "DefaultValue") = "No"
                ParamsValue(prI, "BeginDate", "ReadOnly") = True
                ParamsValue(prI, "EndDate", "ReadOnly") = True
            End If
            ParamsValue(prI, "Callback") = Me
            ' Cancel sets hasError so that the exit shows no error message.
            If fErrorProcess.InputBox(1001, prI, SAFMsgBoxStyle.SAFMsgBoxOKCancel, "") Then
                fDate = ParamsValue(prI, "DocDate")
                fDateBegin = ParamsValue(prI, "BeginDate")
                fDateEnd = ParamsValue(prI, "EndDate")
                fPayoutDate = ParamsValue(prI, "PayoutDate")
                isTaxFreeIncome = (Trim(ParamsValue(prI, "IsTaxFreeIncome")) = "Yes")
                ' allPeriodDoc becomes True for any answer other than "Yes", which matches the
                ' inverse mapping used for the defaults.
                allPeriodDoc = (Trim(ParamsValue(prI, "AllPeriodDocuments")) <> "Yes")
            Else
                hasError = True
                GoTo ErrorProcess
            End If
        Else
            isTaxFreeIncome = True
        End If : prI = Nothing
        ' The choices are saved and become the next run's defaults.
        mSAFConnect.SetUserOption(fUserID, "WDAccount.WDHoldback", "IsTaxFreeIncome", isTaxFreeIncome, False)
        mSAFConnect.SetUserOption(fUserID, "WDAccount.WDHoldback", "AllPeriodDocuments", allPeriodDoc, False)
        Dim sFilterF As String = ""
        ' In monthly mode the old links from these account documents to holdbacks are removed,
        ' because the new monthly holdback replaces the per-document ones.
        If Not allPeriodDoc Then mSAFConnect.ExecuteSQL("DELETE REL FROM GDocRel REL" & vbNewLine &
                                                        "WHERE EXISTS(SELECT * FROM " & fTable & " T WHERE REL.IDPrevDoc=T.ID AND REL.PrevDocName=N'WDAccount' AND REL.NextDocName=N'WDHoldback')", SQLExecuteEnum.SAFExecute)
        ' Builds the person filter passed on to the holdback. For example, persons 7 and 12 give "
        ' AND R.IDWRPerson IN(7,12)", and no persons give an empty filter.
        q = mSAFConnect.Parent.InitObject("SELECT DISTINCT R.IDWRPerson FROM WDocumentRow R INNER JOIN " & fTable & " T ON R.IDWDocument=T.ID", "", "", "", SAFRecordSetType.SAFOpenStatic)
        Do While Not q.EOF
            sFilterF = sFilterF & "," & CStr(q.Field("IDWRPerson")) : q.NextRec()
        Loop : q.Attributes(ISAFObjectAttributeEnum.SAFReleaseObject) = True : q = Nothing
        If sFilterF <> "" Then sFilterF = " AND R.IDWRPerson IN(" & Mid(sFilterF, 2) & ")"
        If allPeriodDoc Then
            ' Per-document mode makes one row per source document. The payout date is the chosen
            ' one, or the document's own DocDate when the chosen date is the zero date 12/30/1899.
            q = mSAFConnect.Parent.InitObject("SELECT D.ID, T.IDWDHoldback, YEAR(D.DocDate) AS YDate, MONTH(D.DocDate) AS MDate" & If(fPayoutDate = #12/30/1899#, ", D.DocDate", ", " & SQLDate(fPayoutDate, False, False)) & " AS PayoutDate" & vbNewLine &
                                              vbTab & ", D.IDWorker" & vbNewLine &
                                              "FROM WDAccount D INNER JOIN " & fTable & " T ON D.ID=T.ID", "", "", "", SAFRecordSetType.SAFOpenStatic)
        Else
            ' Monthly mode makes one row per year and month with the lowest IDWorker. When the
            ' payout date is zero, DocDate is also grouped, so each distinct document date gets
            ' its own row and payout date.
            q = mSAFConnect.Parent.InitObject("SELECT NULL AS ID, NULL AS IDWDHoldback, YEAR(D.DocDate) AS YDate, MONTH(D.DocDate) AS MDate" & If(CLng(fPayoutDate.ToOADate()) = 0, ", D.DocDate", ", " & SQLDate(fPayoutDate, False, False)) & " AS PayoutDate" & vbNewLine &
                                              vbTab & ", MIN(D.IDWorker) AS IDWorker" & vbNewLine &
                                              "FROM WDAccount D INNER JOIN " & fTable & " T ON D.ID=T.ID" & vbNewLine &
                                              "GROUP BY YEAR(D.DocDate), MONTH(D.DocDate)" & If(fPayoutDate = #12/30/1899#, ", D.DocDate", ""), "", "", "", SAFRecordSetType.SAFOpenStatic)
        End If
        If q.EOF Then
            fMsg = mSAFConnect.Parent.Translate("Err_NoHoldbackRows", SAFLanguageEnum.SAFBaseLanguage, SAFLanguageEnum.SAFUserLanguage)
            GoTo ErrorProcess
        End If : If allPeriodDoc And Not (CInt(q.Field("IDWDHoldback")) = 0) Then
            Dim qq As ISAFObject = mSAFConnect.Parent.InitObject("select count(*) as C" & vbNewLine &
                                                                 "from WDocumentRow" & vbNewLine &
                                                                 "where IDWDocument=" & CStr(q.Field("IDWDHoldback")) & vbNewLine &
                                                                 vbTab & "and IDVDVoucherRow is not null", "", "", "", SAFRecordSetType.SAFOpenStatic)
            If Not qq.EOF Then
                If CInt(qq.Field("C")) > 0 Then
                    If fErrorProcess.MsgBox(mSAFConnect.UserID, mSAFConnect.Parent.Translate("Err_HoldbackRelatedPayments", SAFLanguageEnum.SAFBaseLanguage, SAFLanguageEnum.SAFUserLanguage), SAFMsgBoxStyle.SAFMsgBoxYesNo Or SAFMsgBoxStyle.SAFMsgBoxQuestion, "", "", 0) = SAFMsgBoxResult.SAFMsgBoxNo Then
                        hasError = True : GoTo ErrorProcess
                    End If
                End If
            End If : qq.Attributes(ISAFObjectAttributeEnum.SAFReleaseObject) = True : qq = Nothing
        End If : Dim prGRDocType As Integer = mSAFConnect.GetUserOption(fUserID, "WDHoldback", "GRDocType", 0, False),
        prGRDocSeries As Integer = mSAFConnect.GetUserOption(fUserID, "WDHoldback", "GRDocSeries", 0, False)
        ' The document type and series come from user options and must both be set before any
        ' holdback is written.
        If prGRDocType = 0 Then
            fMsg = mSAFConnect.Parent.Translate("WDHoldback", SAFLanguageEnum.SAFBaseLanguage, SAFLanguageEnum.SAFUserLanguage) & " - " & mSAFConnect.Parent.Translate("Err_DocTypeMissing", SAFLanguageEnum.SAFBaseLanguage, SAFLanguageEnum.SAFUserLanguage) : GoTo ErrorProcess
        ElseIf prGRDocSeries = 0 Then
            fMsg = mSAFConnect.Parent.Translate("WDHoldback", SAFLanguageEnum.SAFBaseLanguage, SAFLanguageEnum.SAFUserLanguage) & " - " & mSAFConnect.Parent.Translate("Err_DocSeriesMissing", SAFLanguageEnum.SAFBaseLanguage, SAFLanguageEnum.SAFUserLanguage) : GoTo ErrorProcess
        End If
        ' Sets the progress maximum to eight steps per result row plus two.
        If Not fErrorProcess Is Nothing Then fErrorProcess.Notify(1001, enuSAFNotifies.SAFSetMaximum, "", q.Count * 8 + 2)
        If Not fErrorProcess Is Nothing Then fErrorProcess.Notify(1001, enuSAFNotifies.SAFSetValue, "", Nothing)
        Do While Not q.EOF
            fInsertNew = False
            Dim fFilter As String
            ' The filter limits which account documents the holdback reads, either one document or
            ' one year and month. It is passed on as WDAccountFilter.
            If allPeriodDoc Then
                fFilter = " AND D.ID=" & CStr(q.Field("ID"))
            Else
                fFilter = " AND YEAR(D.DocDate)=" & CStr(q.Field("YDate")) & " AND MONTH(D.DocDate)=" & CStr(q.Field("MDate"))
            End If : If allPeriodDoc And Not (CInt(q.Field("IDWDHoldback")) = 0) Then
                mSAFConnect.ExecuteSQL("DELETE FROM WDocumentRow WHERE IDWDocument=" & CStr(q.Field("IDWDHoldback")),
                                       SQLExecuteEnum.SAFExecute)
                qDoc = mSAFConnect.Parent.InitObject("WDHoldback", "", "ID = " & CStr(q.Field("IDWDHoldback")), "", SAFRecordSetType.SAFOpenDynamic)
                If qDoc.EOF Then
                    qDoc.Attributes(ISAFObjectAttributeEnum.SAFReleaseObject) = True : qDoc = Nothing
                    qDoc = mSAFConnect.Parent.InitObject("WDHoldback", "", "0=1", "", SAFRecordSetType.SAFOpenDynamic) : qDoc.AddNew() : fInsertNew = True
                End If
            Else
                qDoc = mSAFConnect.Parent.InitObject("WDHoldback", "", "0=1", "", SAFRecordSetType.SAFOpenDynamic)
                qDoc.AddNew()
                fInsertNew = True
            End If : With qDoc
                .Field("IDGRDocType") = prGRDocType
                .Field("IDGRDocSeries") = prGRDocSeries
                .Field("DocDate") = fDate
                .Field("DealDate") = fDate
                .Field("BeginDate") = fDateBegin
                .Field("EndDate") = fDateEnd
                ' The payout date comes from the result row, so in the zero-date case it is the
                ' document date.
                .Field("PayoutDate") = q.Field("PayoutDate")
                .Field("IDEREmployee") = GetEmployeeID(mSAFConnect)
                .Field("IDWorker") = q.Field("IDWorker")
                If mSAFConnect.GetUserOption(0, "Wages", "PartialPayout", 0, False) Then .Field("PartialPayout") = True
                .Update()
                ' Only newly added holdbacks in per-document mode need a new GDocRel link, because
                ' reused ones keep their existing link.
                If allPeriodDoc And fInsertNew Then mSAFConnect.ExecuteSQL("INSERT INTO GDocRel(IDPrevDoc, IDNextDoc, PrevDocName, NextDocName)" & vbNewLine &
                                                                           "VALUES (" & CStr(q.Field("ID")) & ", " & CStr(.Field("ID")) & ", 'WDAccount', 'WDHoldback')", SQLExecuteEnum.SAFExecute)
                ' The parameters for the holdback's own CreateWDHoldback carry the filters, the
                ' period and the tax-free choice. The method reports success in HoldbackOK and the
                ' new ID in ReturnID.
                prI = mSAFConnect.Parent.newISAFParams()
                ParamsValue(prI, "ID", "1") = .Field("ID")
                ParamsValue(prI, "NoUI") = True
                ParamsValue(prI, "WDAccountFilter") = fFilter
                ParamsValue(prI, "FromSourceDoc") = allPeriodDoc
                ParamsValue(prI, "IsTaxFreeIncome") = isTaxFreeIncome
                ParamsValue(prI, "PersonFilter") = sFilterF
                ParamsValue(prI, "BeginDate") = .Field("BeginDate")
                ParamsValue(prI, "EndDate") = .Field("EndDate") : If Not fErrorProcess Is Nothing Then ParamsValue(prI, "CallBack") = CType(ParamsValue(pParams, "CallBack"), ISAFCallback)
                .Execute("CreateWDHoldback", prI, 0)
                ' The cursor moves on before the result is checked. A failed holdback is deleted
                ' from GDocument along with any WDPayout documents that follow it in GDocRel.
                q.NextRec() : If Not CBool(ParamsValue(prI, "HoldbackOK")) Then
                    mSAFConnect.ExecuteSQL("DELETE FROM GDocument" & vbNewLine &
                                           "WHERE EXISTS(SELECT * FROM GDocRel REL WHERE REL.PrevDocName=N'WDHoldback' AND REL.NextDocName=N'WDPayout'" & vbNewLine &
                                           vbTab & vbTab & vbTab & vbTab & "AND GDocument.ID=REL.IDNextDoc AND REL.IDPrevDoc=" & CStr(.Field("ID")) & ")", SQLExecuteEnum.SAFDynamicSharedUpdate)
                    mSAFConnect.ExecuteSQL("DELETE FROM GDocument WHERE ID=" & CStr(.Field("ID")), SQLExecuteEnum.SAFDynamicSharedUpdate)
                End If
                ' TargetID is overwritten on every pass, so the caller receives the ReturnID of
                ' the last holdback.
                ParamsValue(pParams, "TargetID") = ParamsValue(prI, "ReturnID") : prI = Nothing
            End With : qDoc.Attributes(ISAFObjectAttributeEnum.SAFReleaseObject) = True : qDoc = Nothing
        Loop : q.Attributes(ISAFObjectAttributeEnum.SAFReleaseObject) = True : q = Nothing
        ' Dropping the staging table here happens only on the normal path, and is followed by
        ' setting hasError so that no generic error is shown.
        If Trim(fTable) <> "" Then mSAFConnect.ExecuteSQL("IF OBJECT_ID (N'" & fTable & "', N'U') IS NOT NULL DROP TABLE " & fTable, SQLExecuteEnum.SAFExecute)
        hasError = True
ErrorProcess:
        ' For this error number the error description itself becomes the message shown to the
        ' user.
        If Err.Number = -2147220883 Then fMsg = Err.Description
        Err.Clear()
        On Error Resume Next
        If Not q Is Nothing Then q.Attributes(ISAFObjectAttributeEnum.SAFReleaseObject) = True : q = Nothing
        ' A message is added only when the exit was not expected and no specific message was set,
        ' which means an unexpected runtime error.
        If Not hasError And fMsg = "" Then fMsg = mSAFConnect.Parent.Translate("Err_CreateDoc", SAFLanguageEnum.SAFBaseLanguage, SAFLanguageEnum.SAFUserLanguage)
        prI = Nothing
        ' Resets progress, shows any message and closes the progress display. Without a callback
        ' the outcome is seen only through pParams.
        If Not fErrorProcess Is Nothing Then
            fErrorProcess.Notify(1001, enuSAFNotifies.SAFSetValue, "", Nothing)
            If fMsg <> "" Then
                fErrorProcess.MsgBox(1001, fMsg, SAFMsgBoxStyle.SAFMsgBoxExclamation, "", "", 0)
            End If
            fErrorProcess.Notify(1001, enuSAFNotifies.SAFClose, "", Nothing)
        End If
    End Function

#End Region

End Class
