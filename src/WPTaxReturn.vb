' Exposes a COM-visible tax return object that checks the current record of a wrapped data object.
' IsValid first defers to the wrapped object's own validity, then requires a DocDate on or after
' 1900, and leaves a translated reason in a shared error field when a check fails.
Option Compare Text

Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib

<System.Runtime.InteropServices.ProgId("WPTaxReturn_NET.WPTaxReturn")> _
<System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.None)> _
<System.Runtime.InteropServices.ComDefaultInterface(GetType(ISAFObject))> _
<System.Runtime.InteropServices.ComVisible(True)> _
Partial Public Class WPTaxReturn
    Implements ISAFObject

#Region "Property Variables"
    Private mSAFConnect As ISAFConnect
    Private mData As ISAFObject
    Private mParent As ISAFObject
    ''' <summary>
    ''' Reason for the last failed IsValid check; only the failing branches overwrite it.
    ''' </summary>
    Private mErrorDescription As String = ""
#End Region


#Region "Interface Code"
    Private ReadOnly Property IsValid() As Boolean Implements ISAFObject.IsValid
        Get
            If mData.IsValid Then

                ' With no current record there is no DocDate to check, so the object counts as
                ' valid.
                If mData.EOF Then
                    Return True
                End If

                If IsDBNull(mData.Field("DocDate")) OrElse CStr(mData.Field("DocDate")) = "" Then
                    mErrorDescription = mSAFConnect.Parent.Translate("DocDate", SAFLanguageEnum.English_Eng, SAFLanguageEnum.Interface) & _
                                        mSAFConnect.Parent.Translate("Err_MustHaveAValue", SAFLanguageEnum.English_Eng, SAFLanguageEnum.Interface)
                    Return False

                ElseIf IsDBNull(mData.Field("DocDate")) OrElse CDate(mData.Field("DocDate")) < New Date(1900, 1, 1) Then
                    ' A date before 1 January 1900, such as 31 December 1899, gets the same
                    ' message as an empty date.
                    mErrorDescription = mSAFConnect.Parent.Translate("DocDate", SAFLanguageEnum.English_Eng, SAFLanguageEnum.Interface) & _
                                        mSAFConnect.Parent.Translate("Err_MustHaveAValue", SAFLanguageEnum.English_Eng, SAFLanguageEnum.Interface)
                    Return False
                Else
                    Return True
                End If
            Else
                ' Passes on the wrapped object's own reason instead of a translated message.
                mErrorDescription = CStr(mData.Attributes(ISAFObjectAttributeEnum.ObjectAttributeInvalidReason))
                Return False
            End If
        End Get
    End Property

    Public Function AfterUpdate(ByRef pParams As SAFParamsTypeLib.ISAFParams) As Object
        Return Nothing
    End Function
#End Region

End Class
