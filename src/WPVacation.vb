' Validates the vacation record held in a master ISAFObject and exposes the class to COM under a
' fixed ProgId. IsValid checks pay-account and begin-date fields in a fixed order, stores a
' translated message at the first failure, and otherwise defers to the master object.
Option Compare Text
Option Strict Off
Option Explicit On

Imports System.Runtime.InteropServices
Imports Microsoft.VisualBasic
Imports ww10_net
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFServFunctions
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.SAFParser
<ComVisible(True), ClassInterface(ClassInterfaceType.None), ComDefaultInterface(GetType(ISAFObject)), ProgId("WPVacation_NET.WPVacation")>
Partial Public Class WPVacation
    Implements ISAFObject

    ' The connector object to the database
    Private mSAFConnect As ISAFConnect

    ' The Master Object (first depth). It's also another ISAFObject
    Private mData As ISAFObject
    Private mParent As ISAFObject
    ''' <summary>
    ''' Holds the latest failure message; a passing check leaves it unchanged.
    ''' </summary>
    Private mErrorDescription As String = ""

    Private ReadOnly Property ISAFObjectIsValid() As Boolean Implements ISAFObject.IsValid
        Get
            ' Fails when the account-ID list is present but blank and no category is set; this
            ' runs even at EOF.
            If IsDBNull(mData.Field("WRPayAccountIDs")) = False And mData.Field("WRPayAccountIDs") = "" And mData.Field("IDWRPayAccountCat") = 0 Then
                mErrorDescription = mSAFConnect.Parent.Translate("WRPayAccount", SAFLanguageEnum.SAFFirstLang) & "/" & mSAFConnect.Parent.Translate("WRPayAccountCat", SAFLanguageEnum.SAFFirstLang) & mSAFConnect.Parent.Translate("Err_MustHaveAValue", SAFLanguageEnum.SAFFirstLang)
                ISAFObjectIsValid = False
            ElseIf mData.EOF Then
                ' With no current record there are no dates to check.
                ISAFObjectIsValid = True
            ElseIf CDate(mData.Field("BeginDateFrom")) < #1/1/1900# Then
                ' A date before 1/1/1900 counts as missing.
                mErrorDescription = mSAFConnect.Parent.Translate("BeginDateFrom", SAFLanguageEnum.SAFFirstLang) & mSAFConnect.Parent.Translate("Err_MustHaveAValue", SAFLanguageEnum.SAFFirstLang)
                ISAFObjectIsValid = False
            ElseIf CDate(mData.Field("BeginDateTo")) < #1/1/1900# Then
                mErrorDescription = mSAFConnect.Parent.Translate("BeginDateTo", SAFLanguageEnum.SAFFirstLang) & mSAFConnect.Parent.Translate("Err_MustHaveAValue", SAFLanguageEnum.SAFFirstLang)
                ISAFObjectIsValid = False
            Else
                ' The master object's own validation decides once these checks pass.
                If mData.IsValid = True Then
                    ISAFObjectIsValid = True
                Else
                    ISAFObjectIsValid = False
                End If
            End If
        End Get
    End Property

End Class
