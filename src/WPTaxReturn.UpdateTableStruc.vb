' When the Action parameter is Update_View, asks the connection to create view C_TaxReturnL3 with
' DocDate split into year and month, then passes the parameters to mData's UpdateTableStruc in
' every case.
Option Compare Text

Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.ServFunctions

Partial Public Class WPTaxReturn
    Implements ISAFObject

    Public Function UpdateTableStruc(ByRef pParams As ISAFParams)
        Dim lRetValue
        Dim lParams As ISAFParams
        lRetValue = Nothing
        ' Option Compare Text makes this comparison case-insensitive.
        If (CStr(ParamsValue(pParams, "Action")) = "Update_View") Then
            lParams = mSAFConnect.Parent.newISAFParams
            ParamsValue(lParams, "Name") = "C_TaxReturnL3"
            ParamsValue(lParams, "Select") = _
                "SELECT ID, IDSAFUser, WRPersonIDs, YEAR(DocDate) AS YearNum, MONTH(DocDate) AS MonthNum, EmpOrder, " & _
                "Chief, Worker, Phone, E_mail " & _
                "FROM WPTaxReturn"
            mSAFConnect.Execute("CreateView", lParams)
            lParams = Nothing
        End If
        ' Runs whether or not the view step ran.
        mData.Execute("UpdateTableStruc", pParams, 0)
        ' lRetValue is never reassigned, so this returns Nothing.
        Return lRetValue
    End Function

End Class
