' Passes an account's after-update event on to a generic document object, and fills a sort table
' with pay accounts. AfterUpdate first makes sure the parameters carry the loaded record under
' "DocObj".
Option Compare Text

Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.ServFunctions

Partial Public Class WDAccount
    Implements ISAFObject
    Implements ISAFCallback

    Public Function AfterUpdate(ByRef pParams As ISAFParams)
        Dim DocObj As ISAFObject

        ' Reading a missing "DocObj" entry raises an error, so errors are ignored just for this
        ' read, leaving DocObj as Nothing.
        On Error Resume Next
        DocObj = SAFServFunctions.ParamsValue(pParams, "DocObj")
        On Error GoTo 0
        If DocObj Is Nothing Then
            ' Loads this account by the "ID" parameter and stores it in the parameters for the
            ' document handler.
            SAFServFunctions.ParamsValue(pParams, "DocObj") = mSAFConnect.Parent.InitObject(ISAFObject_SAFType, , "ID=" & SAFServFunctions.ParamsValue(pParams, "ID"))
        End If
        DocObj = mSAFConnect.Parent.NewObject("GDocument")
        DocObj.Execute("AfterUpdate", pParams, 0)
        DocObj = Nothing
    End Function

    Private Sub SortPayAccount(Optional ByVal DescOrder As Boolean = False, Optional ByVal TableName As String = "")
        Dim i As Integer
        Dim qAcc As ISAFObject

        If TableName = "" Then TableName = "tmpPayAccountList"
        ' UNION drops duplicate rows, so each account appears once: OCount is 1 without department
        ' rows and 2 with them.
        qAcc = mSAFConnect.Parent.InitObject("SELECT DISTINCT A.ID, A.Name, A.OCount" & vbNewLine & _
                                             "FROM (SELECT A.ID, A.Name, 1 AS OCount FROM WRPayAccount A WHERE NOT EXISTS (SELECT * FROM WRPayAccountDep DEP WHERE A.ID=DEP.IDWRPayAccount)" & vbNewLine & _
                                                   "		UNION SELECT A.ID, A.Name, 2 AS OCount FROM WRPayAccount A INNER JOIN WRPayAccountDep DEP ON A.ID=DEP.IDWRPayAccount) A" & vbNewLine & _
                                             "ORDER BY A.OCount" & If(DescOrder, " DESC", ""), , , , SAFRecordSetType.SAFRecordSetTypeLocate)
        With qAcc
            Do While Not .EOF
                ' SortNo counts from 1 in query order, so two unlinked accounts get 1 and 2 and a
                ' linked one gets 3.
                i = i + 1
                mSAFConnect.ExecuteSQL("INSERT INTO " & TableName & "(AccountID, SortNo) VALUES (" & .Field("ID") & ", " & i & ")")
                .NextRec()
            Loop
        End With
        qAcc = Nothing
    End Sub
End Class
