Option Compare Text
Option Strict Off
Option Explicit On

Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.ServFunctions

Partial Public Class WDHoldback
	Implements ISAFObject
	'génération d'un document retenue.
    Public Function CreateWDHoldback(ByRef pParams As ISAFParams) As Object
        Dim lngUserID As Integer
        Dim objRS As ISAFObject
        Dim objRS2 As ISAFObject
        Dim objSAFCallBack As ISAFCallback
        Dim lngHoldbackID As Integer
        Dim lngCompanyID As Integer
        Dim datBeginDate As Date
        Dim datEndDate As Date
        Dim datDocumentDate As Date
        Dim strError As String
        Dim lngMaxCount As Integer
        Dim objWDAccount As ISAFParams
        Dim strHoldbackFilter As String
        Dim objHoldback As ISAFObject
        Dim objParamsHoldback As ISAFParams
        Dim strPersonFilter As String
        Dim dblFixedAmount As Decimal
        Dim dblFixedQuantity As Decimal
        Dim blnIsTaxFreeIncome As Boolean
        Dim blnFromSourceDoc As Boolean
        Dim strHoldbackCat As String
        Dim datPayoutDate As Date
        Dim strPayoutDateOption As String
        Dim datEndMonth As Date

        Dim strEREmployeeCatFilter As String
        Dim blnReturnNoUI As Boolean

        strError = ""
        objSAFCallBack = Nothing

        ' Any runtime error jumps to Exit_, where only one error number keeps its own description.
        ' Other errors end with the generic Err_CreateDoc message unless strError was already set.
        On Error GoTo Exit_

        lngUserID = mSAFConnect.UserID

        ' The document to generate is the first value of ID.
        lngHoldbackID = ParamsValue(pParams, "ID", 1)
        If pParams.Exists("CallBack") Then
            objSAFCallBack = CType(ParamsValue(pParams, "CallBack"), ISAFCallback)
        End If

        ' The person limit is 5 on a terminal server and otherwise the ChangeAllowedPersons
        ' attribute; a limit of 0 skips the person count.
        If mSAFConnect.Parent.Attributes(SAFServerAttributeEnum.TerminalServiceSvr) Then
            lngMaxCount = 5 'Terminal Services Server is set
        Else
            lngMaxCount = mSAFConnect.Parent.Attributes(SAFServerAttributeEnum.ChangeAllowedPersons)
        End If

        If lngMaxCount <> 0 Then

            '---PERSON COUNT---Start
            objRS = mSAFConnect.Parent.InitObject("SELECT AccYearBegin FROM BRAccountingYear ORDER BY AccYearBegin DESC", "", "", "", SAFRecordSetType.saftAdo)
            ' Years are read newest first and the cursor moves twice, so the date is the third
            ' newest year's start plus one day. With fewer than three years, datEndMonth keeps its
            ' default value.
            With objRS
                If Not .EOF Then
                    .NextRec()
                    If Not .EOF Then
                        .NextRec()
                        If Not .EOF Then
                            datEndMonth = CDate(.Field("AccYearBegin"))
                            datEndMonth = datEndMonth.AddDays(1)
                        End If
                    End If
                End If
            End With
            objRS.Attributes(rdoENConstants.rdConceptDefault) = True
            objRS = Nothing

            ' One query counts distinct persons across all holdback documents; the other counts
            ' only those on documents dated from datEndMonth on.
            If datEndMonth = #12/30/1899# Then
                'Si l'usage est fini...
                objRS = CType(mSAFConnect.Parent.InitObject("SELECT DISTINCT R.IDWRPerson" _
                                                           & " FROM WDHoldback D INNER JOIN WDocumentRow R ON D.ID=R.IDWDocument", "", "", "", SAFRecordSetType.saftAdo), ISAFObject)

            Else
                '...compter les personnes qui ont une retenue dans l'année courante (du 1er janvier jusqu'à maintenant)
                objRS = CType(mSAFConnect.Parent.InitObject("SELECT DISTINCT R.IDWRPerson" _
                                                           & " FROM WDHoldback D INNER JOIN WDocumentRow R ON D.ID=R.IDWDocument" _
                                                           & " WHERE D.DocDate>=" & SQLDate(datEndMonth), "", "", "", SAFRecordSetType.saftAdo), ISAFObject)
            End If
            ' Exceeding the limit shows the message and leaves with blnReturnNoUI set, so the exit
            ' adds no error text.
            If objRS.Count > lngMaxCount Then
                objSAFCallBack.MsgBox(1001, mSAFConnect.Parent.Translate("Mes_AllowedPersons"), SAFMsgBoxStyle.saftInformation)
                blnReturnNoUI = True
                GoTo Exit_
            End If
            objRS.Attributes(rdoENConstants.rdConceptDefault) = True
            objRS = Nothing
            '---PERSON COUNT---End
        End If

        ' A certified document is never regenerated; the error text is shown at the exit.
        objRS = CType(mSAFConnect.Parent.InitObject("select count(*) as C" _
                                                   & " from WDocument" _
                                                   & " where ID=" & lngHoldbackID _
                                                   & " and IsCertified=1", "", "", "", SAFRecordSetType.saftAdoStatic), ISAFObject)
        If CInt(objRS.Field("c")) > 0 Then
            strError = mSAFConnect.Parent.Translate("Err_ChangeCertifiedDoc")
            objRS = Nothing
            GoTo Exit_
        Else
            objRS.Attributes(rdoENConstants.rdConceptDefault) = True
            objRS = Nothing
        End If

        ' Existing rows need confirmation only when a callback is present; without one, the delete
        ' further down replaces them silently. Answering No leaves quietly.
        objRS = CType(mSAFConnect.Parent.InitObject("SELECT COUNT(*) AS C FROM WDocumentRow WHERE IDWDocument=" & lngHoldbackID, "", "", "", SAFRecordSetType.saftAdoStatic), ISAFObject)
        If CInt(objRS.Field("c")) > 0 AndAlso Not objSAFCallBack Is Nothing Then
            If objSAFCallBack.MsgBox(1001, mSAFConnect.Parent.Translate("Mes_WagesCreateDocConfirm"), SAFMsgBoxStyle.saftYesNo Or SAFMsgBoxStyle.saftQuestion) = SAFMsgBoxResult.saftNo Then
                blnReturnNoUI = True
                GoTo Exit_
            End If
        End If
        objRS.Attributes(rdoENConstants.rdConceptDefault) = True
        objRS = Nothing

        '-- verifier si les deniers ont déjà été payé
        objRS = CType(mSAFConnect.Parent.InitObject("select count(*) as C" & vbCrLf &
                                                    "from WDocumentRow" & vbCrLf &
                                                    "where IDWDocument=" & lngHoldbackID & vbCrLf &
                                                    vbTab & "and IDVDVoucherRow is not null", "", "", "", SAFRecordSetType.saftAdo), ISAFObject)

        ' Rows linked to a voucher row count as already paid. The user must confirm before they
        ' are deleted and regenerated, and answering No leaves without an error.
        If Not objRS.EOF Then
            If CInt(objRS.Field("C")) > 0 Then
                'certains deniers ont déjà été payés, va t-on le créer quand-même?
                If objSAFCallBack.MsgBox(mSAFConnect.UserID, mSAFConnect.Parent.Translate("Err_HoldbackRelatedPayments"), SAFMsgBoxStyle.saftYesNo Or SAFMsgBoxStyle.saftQuestion) = SAFMsgBoxResult.saftNo Then
                    blnReturnNoUI = True
                    GoTo Exit_
                End If
            End If
        End If

        objRS.Attributes(rdoENConstants.rdConceptDefault) = True
        objRS = Nothing


        'Vérifie si les relations entre retenues sont valides (idep 1920-1)
        objRS = CType(mSAFConnect.Parent.InitObject("SELECT COUNT(REL.ID) AS C" & vbCrLf &
                                                    "FROM WRPayHoldbackRel REL" & vbCrLf &
                                                    vbTab & "INNER JOIN WRPayHoldbackRel REL2 ON REL.IDNotCountHoldback=REL2.IDWRPayHoldback" & vbCrLf &
                                                    vbTab & "INNER JOIN WRPayHoldbackRel REL3 ON REL2.IDNotCountHoldback=REL3.IDWRPayHoldback", "", "", "", SAFRecordSetType.saftAdo), ISAFObject)

        ' Counts chains of three WRPayHoldbackRel rows in which each row's IDNotCountHoldback is
        ' the next row's IDWRPayHoldback. Any such chain stops generation, while chains of one or
        ' two rows pass: rows A to B, B to C and C to D give a count of at least one.
        If CInt(objRS.Field("c")) > 0 Then
            strError = mSAFConnect.Parent.Translate("Err_HoldbackRelations")
            GoTo Exit_
        Else
            objRS.Attributes(rdoENConstants.rdConceptDefault) = True
            objRS = Nothing
        End If

        ' Filters start empty, so an empty header field adds no condition.
        strHoldbackCat = ""
        strPersonFilter = ""
        strHoldbackFilter = ""
        strEREmployeeCatFilter = ""
        strPayoutDateOption = ""

        objRS2 = CType(mSAFConnect.Parent.InitObject("SELECT BeginDate, EndDate, DocDate, PayoutDate, WRPayHoldbackIDs, WRPayHoldbackCatIDs, WRPersonIDs, EREmployeeCatIDs" & vbCrLf _
                                                   & vbTab & ", IDGRCompany, NULL AS IDGRArticle, IDGRProject, IDGRDepartment, IDDRStore, IDWorker" & vbCrLf _
                                                   & vbTab & ", IDGARegister1, IDGARegister2, IDGARegister3, IDGARegister4, IDGARegister5, IDGBRegister1, IDGBRegister2, IDGBRegister3, IDGBRegister4, IDGBRegister5" & vbCrLf _
                                                   & "FROM WDHoldback D" & vbCrLf _
                                                   & "WHERE ID=" & lngHoldbackID, "", "", "", SAFRecordSetType.saftAdo), ISAFObject)

        With objRS2
            If Not .EOF Then
                ' When either period date is empty (before 1900), the period becomes the calendar
                ' month of DocDate, or of today when DocDate is empty too. A DocDate on the 17th
                ' of a 30-day month gives the 1st to the 30th.
                If CDate(.Field("BeginDate")) < #1/1/1900# Or CDate(.Field("EndDate")) < #1/1/1900# Then
                    If CDate(.Field("DocDate")) < #1/1/1900# Then
                        datBeginDate = DateSerial(Year(Today), Month(Today), 1)
                        datEndDate = DateSerial(Year(Today), Month(Today), 1).AddMonths(1).AddDays(-1)
                    Else
                        datBeginDate = DateSerial(Year(CType(.Field("DocDate"), Date)), Month(CType(.Field("DocDate"), Date)), 1)
                        datEndDate = DateSerial(Year(CType(.Field("DocDate"), Date)), Month(CType(.Field("DocDate"), Date)), 1).AddMonths(1).AddDays(-1)
                    End If
                Else
                    datBeginDate = CDate(.Field("BeginDate"))
                    datEndDate = CDate(.Field("EndDate"))
                End If
                datDocumentDate = CDate(.Field("DocDate"))
                datPayoutDate = CDate(.Field("PayoutDate"))
                lngCompanyID = CType(.Field("IDGRCompany"), Integer)

                ' The ID list becomes a condition on alias H and holds no "D.", so
                ' CreateHoldbackRows applies it as a type filter; the category condition is
                ' appended to it.
                strHoldbackCat = If(Trim(CStr(.Field("WRPayHoldbackIDs"))) = "", "", " AND H.ID IN (" & Trim(CStr(.Field("WRPayHoldbackIDs"))) & ")")

                If CStr(.Field("WRPayHoldbackCatIDs")) <> "" Then
                    strHoldbackCat = strHoldbackCat & vbCrLf & vbTab & vbTab & "AND EXISTS(SELECT * FROM WRPayHoldbackCatRel X WHERE H.ID=X.IDWRPayHoldback AND X.IDWRPayHoldbackCat IN(" & Trim(CStr(.Field("WRPayHoldbackCatIDs"))) & "))"
                End If

                ' Person conditions use aliases R and P, which the year check below and both
                ' queries of CreateHoldbackRows provide.
                strPersonFilter = If(Trim(CStr(.Field("WRPERSONIDS"))) = "", "", " AND R.IDWRPerson IN (" & Trim(CStr(.Field("WRPERSONIDS"))) & ")")
                If CStr(.Field("EREmployeeCatIDs")) <> "" Then
                    strPersonFilter = strPersonFilter & vbCrLf & vbTab & vbTab & "AND EXISTS(SELECT * FROM EREmployeeCatRel X WHERE P.IDEREmployee=X.IDEREmployee AND X.IDEREmployeeCat IN(" & Trim(CStr(.Field("EREmployeeCatIDs"))) & "))"
                End If

            Else
                ' A missing header leaves strError empty and blnReturnNoUI unset, so the exit
                ' shows the generic Err_CreateDoc message.
                GoTo Exit_
            End If

        End With

        ' The caller's PersonFilter is appended as it is, so it must begin with " AND" and use the
        ' same aliases.
        strPersonFilter = strPersonFilter & CStr(ParamsValue(pParams, "PersonFilter")) 'pour filtre
        strPayoutDateOption = CStr(mSAFConnect.GetUserOption(lngUserID, "WDHoldback", "PayoutDate", "Next"))
        ' An empty payout date becomes the period's last day for "Current" and the next day for
        ' any other option, "Next" being the default. A period ending on the 30th of a 30-day
        ' month then pays on the 1st of the next month.
        If datPayoutDate = #12/30/1899# Then
            If strPayoutDateOption = "Current" Then
                datPayoutDate = datEndDate
            Else
                datPayoutDate = datEndDate.AddDays(1)
            End If
        End If

        objParamsHoldback = mSAFConnect.Parent.newISAFParams

        ' The dialog appears only with a callback and NoUI false; it offers the period, a fixed
        ' amount and quantity, and the tax-free choice. Without the dialog, the tax-free amount is
        ' subtracted from the base and the fixed amount and quantity stay 0, so amounts are
        ' computed.
        If Not (objSAFCallBack Is Nothing) And Not CBool(ParamsValue(pParams, "NoUI")) Then
            ParamsValue(objParamsHoldback, "BeginDate") = datBeginDate
            ParamsValue(objParamsHoldback, "BeginDate", "DateFormat") = True
            ParamsValue(objParamsHoldback, "BeginDate", "DefaultValue") = datBeginDate
            ParamsValue(objParamsHoldback, "EndDate") = datEndDate
            ParamsValue(objParamsHoldback, "EndDate", "DateFormat") = True
            ParamsValue(objParamsHoldback, "EndDate", "DefaultValue") = datEndDate
            ParamsValue(objParamsHoldback, "Amount") = 0
            ParamsValue(objParamsHoldback, "Amount", "DefaultValue") = 0
            ParamsValue(objParamsHoldback, "Amount", "NumericFormat") = True
            ParamsValue(objParamsHoldback, "Quantity") = 0
            ParamsValue(objParamsHoldback, "Quantity", "DefaultValue") = 0
            ParamsValue(objParamsHoldback, "Quantity", "NumericFormat") = True
            ParamsValue(objParamsHoldback, "IsTaxFreeIncome") = New Object() {"Yes", "No"}
            ParamsValue(objParamsHoldback, "IsTaxFreeIncome", "DefaultValue") = "Yes"
            ParamsValue(objParamsHoldback, "IsTaxFreeIncome", "Translate") = True

            If objSAFCallBack.InputBox(1001, objParamsHoldback) Then

                datBeginDate = CDate(ParamsValue(objParamsHoldback, "BeginDate"))
                datEndDate = CDate(ParamsValue(objParamsHoldback, "EndDate"))
                dblFixedAmount = CDec(ParamsValue(objParamsHoldback, "Amount"))
                dblFixedQuantity = CDec(ParamsValue(objParamsHoldback, "Quantity"))
                ' Option Compare Text makes this comparison case-insensitive; any other answer
                ' means False.
                blnIsTaxFreeIncome = If(Trim(CStr(ParamsValue(objParamsHoldback, "IsTaxFreeIncome"))) = "Yes", True, False)

            Else
                ' Cancelling the dialog leaves without an error message.
                blnReturnNoUI = True
                GoTo Exit_
            End If
        Else
            blnIsTaxFreeIncome = True
        End If

        ' Begin and end must fall in the same calendar month of the same year, so the 25th of one
        ' month to the 5th of the next fails. With NoUI the message is shown here, because the
        ' exit shows it only when NoUI is false.
        If Month(datBeginDate) <> Month(datEndDate) Or Year(datBeginDate) <> Year(datEndDate) Then
            strError = mSAFConnect.Parent.Translate("Err_DocDateOutOfRange")
            If CBool(ParamsValue(pParams, "NoUI")) Then
                objSAFCallBack.MsgBox(1001, strError, SAFMsgBoxStyle.saftExclamation)
            End If
            GoTo Exit_
        End If

        blnFromSourceDoc = ParamsValue(pParams, "FromSourceDoc")
        ' A caller's WDAccountFilter replaces the header's type filters. Its IsTaxFreeIncome,
        ' BeginDate and EndDate replace the dialog values after the month check has run, and the
        ' year check and the generation use them.
        If Trim(ParamsValue(pParams, "WDAccountFilter")) <> "" Then
            strHoldbackFilter = ParamsValue(pParams, "WDAccountFilter")
            blnIsTaxFreeIncome = CBool(ParamsValue(pParams, "IsTaxFreeIncome"))
            datBeginDate = CDate(ParamsValue(pParams, "BeginDate")) 'pour sa passer effectuer la vérification
            datEndDate = CDate(ParamsValue(pParams, "EndDate"))
            If Not objSAFCallBack Is Nothing Then
                objSAFCallBack.Notify(1001, enuSAFNotifies.saftWorking)
            End If
        Else
            ' Otherwise the header's holdback ID and category conditions become the filter.
            If Trim(strHoldbackCat) <> "" Then
                strHoldbackFilter = strHoldbackCat
            End If
            If Not objSAFCallBack Is Nothing Then
                objSAFCallBack.Notify(1001, enuSAFNotifies.saftProgress, , 9)
                objSAFCallBack.Notify(1001, enuSAFNotifies.saftWorking)
            End If
        End If

        ' Unless FromSourceDoc is set, generation stops when any holdback document dated in the
        ' period, this one included, has rows for the filtered persons with a payout date in
        ' another year than the one chosen here.
        If blnFromSourceDoc = False Then
            objRS = mSAFConnect.Parent.InitObject("SELECT COUNT(R.ID) AS C" _
                                             & vbCrLf & "FROM WDHoldback D INNER JOIN WDocumentRow R ON D.ID=R.IDWDocument" & vbCrLf & vbTab & "INNER JOIN WRPerson P ON P.ID=R.IDWRPerson" _
                                             & vbCrLf & "WHERE (D.DocDate BETWEEN " & SQLDate(datBeginDate) & " AND " & SQLDate(datEndDate) & ")" _
                                             & vbCrLf & vbTab & "AND YEAR(D.PayoutDate)<>" & Year(datPayoutDate) & strPersonFilter, "", "", "", SAFRecordSetType.saftAdo)

            If CInt(objRS.Field("c")) <> 0 Then
                strError = mSAFConnect.Parent.Translate("Err_CreateDoc") & vbCrLf & mSAFConnect.Parent.Translate("Err_DiffYearPayout")
                If CBool(ParamsValue(pParams, "NoUI")) Then
                    objSAFCallBack.MsgBox(1001, strError, SAFMsgBoxStyle.saftExclamation)
                End If
                GoTo Exit_
            End If
            objRS = Nothing
        End If

        ' Old rows are deleted before CreateHoldbackRows refills the document. Its error text does
        ' not stop the steps below: the header is still updated, AfterUpdate still runs and
        ' HoldbackOK is still set, and the text is shown at the exit.
        mSAFConnect.ExecuteSQL("DELETE FROM WDocumentRow WHERE IDWDocument=" & lngHoldbackID, SQLExecuteEnum.saftSQLDML)
        strError = CreateHoldbackRows(lngHoldbackID, objSAFCallBack, datBeginDate, datEndDate, datPayoutDate, "WDHoldback", strHoldbackFilter, strPersonFilter, dblFixedAmount, dblFixedQuantity, blnIsTaxFreeIncome, blnFromSourceDoc)

        ' The header gets the final period, which the dialog or the caller may have changed.
        objHoldback = mSAFConnect.Parent.InitObject("WDHoldback", "", "ID=" & lngHoldbackID, "", SAFRecordSetType.saftAdoStatic)
        With objHoldback
            If .EOF Then
                GoTo Exit_
            End If
            .Field("BeginDate") = datBeginDate
            .Field("EndDate") = datEndDate
            .Update()

            ' AfterUpdate receives the same period, payout date, filters, amounts and options that
            ' the rows were generated with.
            objWDAccount = mSAFConnect.Parent.newISAFParams
            ParamsValue(objWDAccount, "ID", 1) = .Field("ID")
            ParamsValue(objWDAccount, "IsCreated") = True
            ParamsValue(objWDAccount, "CreatedByWDAccount") = True
            ParamsValue(objWDAccount, "BeginDate") = datBeginDate
            ParamsValue(objWDAccount, "EndDate") = datEndDate
            ParamsValue(objWDAccount, "PayoutDate") = datPayoutDate
            ParamsValue(objWDAccount, "DocumentFilter") = strHoldbackFilter
            ParamsValue(objWDAccount, "PersonFilter") = strPersonFilter
            ParamsValue(objWDAccount, "FixedAmount") = dblFixedAmount
            ParamsValue(objWDAccount, "FixedQuantity") = dblFixedQuantity
            ParamsValue(objWDAccount, "IsTaxFreeIncome") = blnIsTaxFreeIncome
            ParamsValue(objWDAccount, "FromSourceDoc") = blnFromSourceDoc

            .Execute("AfterUpdate", objWDAccount)
            ' The creation is logged only when GetAudit returns 8 for holdback documents.
            If mSAFConnect.GetAudit(0, "Document", "WDHoldback", 0, 8) = 8 Then
                mSAFConnect.WriteLog(LogActionEnum.saftlogCreate, "WDHoldback", CInt(.Field("ID")), "WDHoldback Created/Updated (from: WDAccount)", CStr(.Field("SourceDocNo")), CInt(CDate(.Field("DocDate")).ToOADate()))
            End If

            ' TargetID hands the document's ID back to the caller.
            ParamsValue(pParams, "TargetID", 1) = .Field("ID")

        End With
        objHoldback = Nothing

        If Not objSAFCallBack Is Nothing Then
            objSAFCallBack.Notify(1001, enuSAFNotifies.saftWorking)
            objSAFCallBack.Notify(1001, enuSAFNotifies.saftWorking)
        End If

        ' Success sets blnReturnNoUI, so the exit adds no generic error.
        ParamsValue(pParams, "HoldbackOK") = True
        ParamsValue(pParams, "ReturnID") = ParamsValue(pParams, "ID", 1)
        blnReturnNoUI = True
Exit_:
        ' Only this error number keeps its description; Err.Clear lets the cleanup start from a
        ' cleared error state.
        If Err.Number = -2147220883 Then
            strError = Err.Description
        End If
        Err.Clear()

        ' From here on errors are ignored, so cleanup and messages always finish.
        On Error Resume Next

        ' Any exit that set neither an error text nor blnReturnNoUI, such as an unexpected error,
        ' reports the generic Err_CreateDoc message.
        If Not blnReturnNoUI And strError = "" Then
            strError = mSAFConnect.Parent.Translate("Err_CreateDoc")
        End If

        objParamsHoldback = Nothing

        ' The callback always ends with EndWork. The error is shown here only when NoUI is false;
        ' with NoUI true, only the month and year checks show their message themselves.
        If Not objSAFCallBack Is Nothing Then
            objSAFCallBack.Notify(1001, enuSAFNotifies.saftWorking)
            If strError <> "" And Not CBool(ParamsValue(pParams, "NoUI")) Then
                objSAFCallBack.MsgBox(1001, strError, SAFMsgBoxStyle.saftExclamation)
            End If
            objSAFCallBack.Notify(1001, enuSAFNotifies.saftEndWork)
        End If
    End Function

End Class
