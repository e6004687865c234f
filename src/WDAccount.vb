' Wraps a WDAccount document record held in mData as a COM-visible SAF object. New records are
' stamped with their document type and reference type. Certified documents are rejected by both
' validation and deletion. A save first passes the record to a GDocument object's "DocUpdate"
' command, then assigns a GUID if none is set, then commits the record. Option Compare Text makes
' every string comparison below case-insensitive.
Option Compare Text
Option Explicit On

Imports System.Runtime.InteropServices
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.ServFunctions

<ProgId("WDAccount_NET.WDAccount")>
<ComVisible(True)>
<ClassInterface(ClassInterfaceType.None)>
<ComDefaultInterface(GetType(ISAFObject))>
Partial Public Class WDAccount
    Implements ISAFObject
    Implements ISAFCallback


#Region "Private Variables"
    Private mSAFConnect As ISAFConnect
    ''' <summary>
    ''' The record every member reads and writes; no member checks it for Nothing before using it.
    ''' </summary>
    Private mData As ISAFObject
    Private mParent As ISAFObject
    Private mErrorDescription As String = ""
#End Region

#Region "OnEvents"
    Private Sub OnAddNew()
        mData.Field("DocName") = "WDAccount"
        mData.Field("REFTYPE") = "WDocument"
    End Sub

    Private Sub OnDelete()
        ' Raising here aborts the delete, because ISAFObject_Delete calls this before
        ' mData.Delete.
        If mData.Field("ISCertified") Then
            Err.Clear()
            Err.Source = "SAFServer"
            Err.Description = mSAFConnect.Parent.Translate("Err_DeleteCertifiedDoc", CType(2, SAFLanguageEnum), CType(1, SAFLanguageEnum))
            Err.Raise(-2147220892)
        End If
    End Sub
#End Region

#Region "ISAFObject Implementation"
    Private ReadOnly Property ISAFObject_IsValid() As Boolean Implements ISAFObject.IsValid
        Get
            ' A certified document fails validation for any change, before the record's own checks
            ' run, and the translated message is left in mErrorDescription.
            If mData.Field("ISCertified") Then
                mErrorDescription = mSAFConnect.Parent.Translate("Err_ChangeCertifiedDoc", CType(2, SAFLanguageEnum), CType(1, SAFLanguageEnum))
                Return False
            End If

            ISAFObject_IsValid = mData.IsValid
            If Not ISAFObject_IsValid Then
                mErrorDescription = CStr(mData.Attributes(ISAFObjectAttributeEnum.ErrorDescription))
            ElseIf mData.EOF Then
                ISAFObject_IsValid = True
            End If
        End Get
    End Property

    Private Function ISAFObject_Update() As Boolean Implements ISAFObject.Update
        Dim IsNew As Boolean = mData.Attributes(ISAFObjectAttributeEnum.IsNew)
        Dim lobjGDocument As ISAFObject
        Dim lparm As ISAFParams

        ' On a new record, an empty WRPersonIDs is replaced by a single space before the save;
        ' existing records keep their value.
        If IsNew AndAlso CStr(mData.Field("WRPersonIDs")) = "" Then
            mData.let_Field("WRPersonIDs", " ")
        End If

        lobjGDocument = mSAFConnect.Parent.NewObject("GDocument")
        lparm = mSAFConnect.Parent.newISAFParams()
        ParamsValue(lparm, "DocObj") = mData
        ' If DocUpdate fails, pending changes are cancelled and the record is flagged invalid, so
        ' False is returned and mData.Update is never called.
        If Not lobjGDocument.Execute("DocUpdate", lparm, 0) Then
            'Restore mData value in case of failure
            ISAFObject_CancelUpdate()
            mData.let_Attributes(ISAFObjectAttributeEnum.AttrValid, False)
            Return False
        Else
            lparm = Nothing
            lobjGDocument = Nothing
        End If
        ' The GUID is set only after DocUpdate succeeds and only when the field is empty, so an
        ' existing GUID is kept.
        If CStr(mData.Field("DocGUID")) = "" Then
            mData.let_Field("DocGUID", Guid.NewGuid.ToString())
        End If

        Return mData.Update
    End Function

    Private Function ISAFObject_Delete() As Boolean Implements ISAFObject.Delete
        OnDelete()
        Return mData.Delete()
    End Function

#End Region

#Region "ISAFCallback Implementation"
    ''' <summary>
    ''' These empty handlers return their type's default value: Nothing, False or zero.
    ''' </summary>
    Private Function ISAFCallback_CallBack(ByVal callerID As Integer, ByVal sCommand As String, Optional ByVal sMessage As String = "", Optional ByVal vParam As Object = Nothing) As Object Implements ISAFCallback.CallBack
    End Function
    Private Function ISAFCallback_InputBox(ByVal callerID As Integer, ByRef Params As ISAFParams, Optional ByVal Buttons As SAFMsgBoxStyle = SAFMsgBoxStyle.MsgBoxOkCancel, Optional ByVal Title As String = "") As Boolean Implements ISAFCallback.InputBox
    End Function
    Private Function ISAFCallback_MsgBox(ByVal callerID As Integer, ByVal Prompt As String, Optional ByVal Buttons As SAFMsgBoxStyle = SAFMsgBoxStyle.MsgBoxOKOnly, Optional ByVal Title As String = "", Optional ByVal Helpfile As String = "", Optional ByVal Context As Integer = 0) As SAFMsgBoxResult Implements ISAFCallback.MsgBox
    End Function
    Private Function ISAFCallback_Notify(ByVal callerID As Integer, ByVal eNotify As enuSAFNotifies, Optional ByVal sMessage As String = "", Optional ByVal vParam As Object = Nothing) As Boolean Implements ISAFCallback.Notify

        Dim params As ISAFParams = Nothing
        ' CType throws if vParam is neither Nothing nor an ISAFParams.
        params = CType(vParam, ISAFParams)
        If sMessage = "AllPeriodDocuments" And params IsNot Nothing Then
            ' For example, "no" makes BeginDate and EndDate read-only; any other value, including
            ' empty, makes them editable again.
            If CStr(ParamsValue(params, "AllPeriodDocuments", "Value")) = "No" Then
                ParamsValue(params, "BeginDate", "ReadOnly") = True
                ParamsValue(params, "EndDate", "ReadOnly") = True
            Else
                ParamsValue(params, "BeginDate", "ReadOnly") = False
                ParamsValue(params, "EndDate", "ReadOnly") = False
            End If
        End If


        ' Returns True for every notification, handled or not.
        ISAFCallback_Notify = True
        params = Nothing
    End Function


#End Region


End Class
