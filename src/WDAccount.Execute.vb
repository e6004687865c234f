' Dispatches named commands: four names go to local methods, any other goes to mData.Execute, and
' missing params are first created and optionally seeded with an ID.
Option Compare Text

Imports System.Runtime.InteropServices
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.SAFParser
Imports Mellaria.SAF.ServFunctions

Partial Public Class WDAccount
    Implements ISAFObject
    Implements ISAFCallback

    Private Function ISAFObject_Execute(name As String, Optional ByRef params As ISAFParams = Nothing, Optional pID As Integer = Nothing) As Object Implements ISAFObject.Execute
        If params Is Nothing Then
            params = mSAFConnect.Parent.newISAFParams()
            ' For an Integer, Nothing equals 0, so a pID of 0 is never stored.
            If pID <> Nothing Then
                ParamsValue(params, New String() {"ID", "1"}) = pID
            End If
        End If
        ' Option Compare Text makes these name matches case-insensitive.
        Select Case name
            Case "AfterUpdate"
                Return AfterUpdate(params)
            Case "CreateWDAccount"
                Return CreateWDAccount(params)
            Case "CreateWDAccountAll"
                Return CreateWDAccountAll(params)
            Case "CreateWDHoldback"
                Return CreateWDHoldback(params)
            Case Else
                ' Every other name is passed on to mData, along with the same params.
                Return mData.Execute(name, params, 0)
        End Select

    End Function

End Class
