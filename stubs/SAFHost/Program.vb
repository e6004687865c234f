' The example host (a stand-in for the SAF host program, which is not here): a console program
' that does the host's part for a user over one database file, and is the ISAFCallback the
' module's commands talk to.
'
'   SAFHost <db> setup
'   SAFHost <db> add <Kind> Field=Value ...
'   SAFHost <db> edit <Kind> <ID> Field=Value ...
'   SAFHost <db> delete <Kind> <ID> [--answer=No]
'   SAFHost <db> list <Kind> [filter]
'   SAFHost <db> run <Kind> <Command> <ID> Key=Value ... [--answer=No] [--cancel] [dialog:Key=Value ...] [OB=Up|Down[:ParentField]]
'
' MsgBox answers Yes/OK unless --answer=No; InputBox prints its values, takes the dialog:
' overrides and answers OK unless --cancel; Notify prints the progress text.
Imports System.Globalization
Imports Mellaria.SAF.Server
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib

Namespace Mellaria.SAF.Host

    Public Class HostCallback
        Implements ISAFCallback

        Public Answer As SAFMsgBoxResult = CType(6, SAFMsgBoxResult)
        Public Cancel As Boolean
        Public ReadOnly DialogValues As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
        Public ReadOnly Output As New IO.StringWriter

        Private Sub Print(ByVal pText As String)
            Console.WriteLine(pText)
            Output.WriteLine(pText)
        End Sub

        Public Function CallBack(ByVal callerID As Integer, ByVal sCommand As String, Optional ByVal sMessage As String = "", Optional ByVal vParam As Object = Nothing) As Object Implements ISAFCallback.CallBack
            Print("CallBack: " & sCommand & " " & sMessage)
            Return Nothing
        End Function

        Public Function InputBox(ByVal callerID As Integer, ByRef Params As ISAFParams, Optional ByVal Buttons As SAFMsgBoxStyle = SAFMsgBoxStyle.MsgBoxOkCancel, Optional ByVal Title As String = "") As Boolean Implements ISAFCallback.InputBox
            Print("InputBox: " & Title)
            For Each lName As String In Params.Names
                Dim lItem As ISAFParams = Params.Item(lName)
                If DialogValues.ContainsKey(lName) Then
                    lItem.Value = DialogValues(lName)
                ElseIf TypeOf lItem.Value Is Object() Then
                    ' A choice list: the dialog answers with its default, else its first choice.
                    lItem.Value = If(lItem.Exists("DefaultValue"), lItem.Item("DefaultValue").Value, CType(lItem.Value, Object())(0))
                End If
                Print("  " & lName & " = " & Show(Params.Item(lName).Value))
            Next
            Return Not Cancel
        End Function

        Public Function MsgBox(ByVal callerID As Integer, ByVal Prompt As String, Optional ByVal Buttons As SAFMsgBoxStyle = SAFMsgBoxStyle.MsgBoxOKOnly, Optional ByVal Title As String = "", Optional ByVal Helpfile As String = "", Optional ByVal Context As Integer = 0) As SAFMsgBoxResult Implements ISAFCallback.MsgBox
            Dim lYesNo As Boolean = (CInt(Buttons) And 4) = 4
            Dim lResult As SAFMsgBoxResult = If(lYesNo, Answer, If(Answer = SAFMsgBoxResult.saf_vbNo, CType(2, SAFMsgBoxResult), CType(1, SAFMsgBoxResult)))
            Print("MsgBox: " & Prompt & If(lYesNo, " -> " & If(lResult = SAFMsgBoxResult.saf_vbNo, "No", "Yes"), ""))
            Return lResult
        End Function

        Public Function Notify(ByVal LogMsgId As Integer, ByVal NotifyType As enuSAFNotifies, Optional ByVal NotifyText As String = "", Optional ByVal LogData As Object = Nothing) As Boolean Implements ISAFCallback.Notify
            If NotifyText <> "" Then Print("Notify: " & NotifyText)
            Return True
        End Function

        Public Shared Function Show(ByVal pValue As Object) As String
            If pValue Is Nothing OrElse IsDBNull(pValue) Then Return ""
            If TypeOf pValue Is Date Then Return CDate(pValue).ToString("yyyy-MM-dd", CultureInfo.InvariantCulture)
            If TypeOf pValue Is Object() Then Return String.Join("|", CType(pValue, Object()).Select(Function(v) Show(v)))
            If TypeOf pValue Is ISAFObject Then Return "(" & CType(pValue, ISAFObject).SAFType & ")"
            Return Convert.ToString(pValue, CultureInfo.InvariantCulture)
        End Function
    End Class

    Public Module Program
        ''' <summary>The ID of the form, and of its shortcut, that the example host is.</summary>
        Public Const HostForm As Integer = 1

        ' A command-line value: a date or a number where it reads as one, else the text.
        Public Function Parse(ByVal pText As String, ByVal pNumbers As Boolean) As Object
            Dim lDate As Date, lNumber As Decimal
            If Text.RegularExpressions.Regex.IsMatch(pText, "^\d{4}-\d\d-\d\d$") AndAlso Date.TryParse(pText, CultureInfo.InvariantCulture, DateTimeStyles.None, lDate) Then Return lDate
            If pNumbers AndAlso Text.RegularExpressions.Regex.IsMatch(pText, "^-?\d+(\.\d+)?$") AndAlso Decimal.TryParse(pText, NumberStyles.Float, CultureInfo.InvariantCulture, lNumber) Then
                If lNumber = Math.Truncate(lNumber) AndAlso Math.Abs(lNumber) < Integer.MaxValue Then Return CInt(lNumber)
                Return lNumber
            End If
            Return pText
        End Function

        Private Sub PrintParams(ByVal pParams As ISAFParams, ByVal pIndent As String)
            For Each lName As String In pParams.Names
                Dim lChild As ISAFParams = pParams.Item(lName)
                If TypeOf lChild.Value Is ISAFCallback Then Continue For
                Console.WriteLine(pIndent & lName & " = " & HostCallback.Show(lChild.Value))
                PrintParams(lChild, pIndent & "  ")
            Next
        End Sub

        Private Sub PrintRecord(ByVal pObject As ISAFObject)
            Dim lParts As New List(Of String)
            For i As Integer = 0 To pObject.Fields.Count - 1
                Dim lField As ISAFField = pObject.Fields(i)
                If lField.LinkObject <> "" OrElse CInt(lField.FType) = 1000 Then Continue For
                Dim lText As String = HostCallback.Show(pObject.Field(lField.Name))
                If lText <> "" AndAlso lText <> "0" AndAlso lText <> "1899-12-30" AndAlso lText <> "False" Then lParts.Add(lField.Name & "=" & lText)
            Next
            Console.WriteLine(String.Join(" ", lParts))
        End Sub

        ''' <summary>The message of a refused save: the object's error text, which its IsValid fills.</summary>
        Public Function Refusal(ByVal pObject As ISAFObject) As String
            Dim lValid As Boolean = pObject.IsValid
            Return CStr(pObject.Attributes(CType(SAFData.AttrError, ISAFObjectAttributeEnum)))
        End Function

        ' Saves the record as the host does: its Update, which checks IsValid before writing, then its AfterUpdate.
        Private Function Save(ByVal pServer As ISAFServer, ByVal pObject As ISAFObject) As Integer
            If Not pObject.Update() Then
                Console.WriteLine("Refused: " & Refusal(pObject))
                pObject.CancelUpdate()
                Return 1
            End If
            Console.WriteLine("Saved " & pObject.SAFType & " ID=" & CStr(pObject.Field("ID")))
            AfterUpdate(pServer, pObject)
            Return 0
        End Function

        ''' <summary>The host's part after a save: the record's AfterUpdate with its ID and the record as DocObj.</summary>
        Public Sub AfterUpdate(ByVal pServer As ISAFServer, ByVal pObject As ISAFObject)
            Dim lParams As ISAFParams = pServer.newISAFParams()
            ServFunctions.ParamsValue(lParams, "ID", "1") = CInt(pObject.Field("ID"))
            ServFunctions.ParamsValue(lParams, "DocObj") = pObject
            ServFunctions.ParamsValue(lParams, "CallBack") = pServer.SAFConnect.Attributes(ISAFConnectAttributeEnum.CBObject)
            pObject.Execute("AfterUpdate", lParams)
        End Sub

        ''' <summary>
        ''' A kind opened for a new record as the host's form shows it: among the records of the
        ''' parent that its first link ID names (so a row's AddNew sees its siblings), and with the
        ''' user and the IDs of the form and its shortcut, which the example host is.
        ''' </summary>
        Public Function NewRecord(ByVal pServer As ISAFServer, ByVal pKind As String, ByVal pParent As String, ByVal pParentID As Object) As ISAFObject
            Dim lObject As ISAFObject = pServer.InitObject(pKind, "", If(pParent = "", "0=1", pParent & "=" & CLng(pParentID)))
            lObject.AddNew()
            For Each lName As String In New String() {"IDSAFShortCut", "IDSAFForms"}
                If lObject.Fields.Exists(lName) Then lObject.Field(lName) = HostForm
            Next
            If lObject.Fields.Exists("IDSAFUser") AndAlso CLng(lObject.Field("IDSAFUser")) = 0 Then lObject.Field("IDSAFUser") = pServer.SAFConnect.UserID
            Return lObject
        End Function

        Private Sub SetFields(ByVal pObject As ISAFObject, ByVal pArgs As IEnumerable(Of String))
            For Each lArg As String In pArgs
                Dim i As Integer = lArg.IndexOf("="c)
                pObject.Field(lArg.Substring(0, i)) = Parse(lArg.Substring(i + 1), False)
            Next
        End Sub

        Public Function Main(ByVal args() As String) As Integer
            If args.Length < 2 Then
                Console.WriteLine("usage: SAFHost <db> setup | add <Kind> F=V.. | edit <Kind> <ID> F=V.. | delete <Kind> <ID> | list <Kind> [filter] | run <Kind> <Command> <ID> K=V.. [--answer=No] [--cancel] [dialog:K=V]")
                Return 2
            End If
            Dim lServer As New SAFServer(args(0))
            Dim lHost As New HostCallback
            lServer.SAFConnect.Attributes(ISAFConnectAttributeEnum.CBObject) = lHost
            Try
                Select Case args(1).ToLowerInvariant()
                    Case "setup"
                        lServer.Setup(GetType(Mellaria.SAF.SAFWages.WDAccount).Assembly)
                        Console.WriteLine("Database set up: " & args(0))
                    Case "add"
                        Dim lParent As String = If(args.Skip(3).FirstOrDefault(Function(a) a.StartsWith("ID", StringComparison.OrdinalIgnoreCase)), "=")
                        Dim lObject As ISAFObject = NewRecord(lServer, args(2), lParent.Split("="c)(0), lParent.Split("="c)(1))
                        SetFields(lObject, args.Skip(3))
                        Return Save(lServer, lObject)
                    Case "edit"
                        Dim lObject As ISAFObject = lServer.InitObject(args(2), "", "ID=" & CLng(args(3)))
                        If lObject.EOF Then Console.WriteLine("No " & args(2) & " ID=" & args(3)) : Return 1
                        SetFields(lObject, args.Skip(4))
                        Return Save(lServer, lObject)
                    Case "delete"
                        Dim lObject As ISAFObject = lServer.InitObject(args(2), "", "ID=" & CLng(args(3)))
                        If lObject.EOF Then Console.WriteLine("No " & args(2) & " ID=" & args(3)) : Return 1
                        If args.Skip(4).Contains("--answer=No", StringComparer.OrdinalIgnoreCase) Then lHost.Answer = SAFMsgBoxResult.saf_vbNo
                        If Not lObject.Delete() Then Console.WriteLine("Refused: " & CStr(lObject.Attributes(CType(SAFData.AttrError, ISAFObjectAttributeEnum)))) : Return 1
                        Console.WriteLine("Deleted " & args(2) & " ID=" & args(3))
                    Case "list"
                        Dim lObject As ISAFObject = lServer.InitObject(args(2), "", If(args.Length > 3, args(3), ""))
                        If lObject.Fields.Exists("ID") Then lObject.Order = "ID" : lObject.Requery()
                        Do While Not lObject.EOF
                            PrintRecord(lObject)
                            lObject.NextRec()
                        Loop
                    Case "run"
                        Dim lObject As ISAFObject = lServer.InitObject(args(2), "", "ID=" & CLng(args(4)))
                        Dim lParams As ISAFParams = lServer.newISAFParams()
                        ServFunctions.ParamsValue(lParams, "ID", "1") = CInt(args(4))
                        ServFunctions.ParamsValue(lParams, "CallBack") = lHost
                        For Each lArg As String In args.Skip(5)
                            Dim i As Integer = lArg.IndexOf("="c)
                            If lArg = "--cancel" Then
                                lHost.Cancel = True
                            ElseIf lArg.StartsWith("--answer=", StringComparison.OrdinalIgnoreCase) Then
                                lHost.Answer = If(lArg.EndsWith("No", StringComparison.OrdinalIgnoreCase), SAFMsgBoxResult.saf_vbNo, CType(6, SAFMsgBoxResult))
                            ElseIf lArg.StartsWith("dialog:", StringComparison.OrdinalIgnoreCase) Then
                                lHost.DialogValues(lArg.Substring(7, i - 7)) = Parse(lArg.Substring(i + 1), True)
                            ElseIf lArg.StartsWith("OB=", StringComparison.OrdinalIgnoreCase) Then
                                ' OB=Up|Down[:ParentField]: the row among the records shown with it (those of
                                ' its parent, else of its cluster), in SortNo order.
                                Dim lMove() As String = lArg.Substring(3).Split(":"c)
                                Dim lCluster As Object = lObject.Attributes(ISAFObjectAttributeEnum.SAFClustered)
                                Dim lColumn As String = If(lMove.Length > 1, lMove(1), If(TypeOf lCluster Is ISAFParams, CStr(ServFunctions.ParamsValue(CType(lCluster, ISAFParams), "Clustered")), ""))
                                Dim lRows As ISAFObject = lServer.InitObject(args(2), "SortNo", If(lColumn = "" OrElse lColumn = "ID", "", lColumn & "=" & CLng(lObject.Field(lColumn))))
                                lRows.Find("ID=" & CLng(args(4)))
                                ServFunctions.ParamsValue(lParams, "OB") = lRows
                                ServFunctions.ParamsValue(lParams, "Direction") = lMove(0)
                            Else
                                ServFunctions.ParamsValue(lParams, lArg.Substring(0, i)) = Parse(lArg.Substring(i + 1), True)
                            End If
                        Next
                        Dim lResult As Object = lObject.Execute(args(3), lParams)
                        Console.WriteLine("Result: " & HostCallback.Show(lResult))
                        PrintParams(lParams, "  ")
                    Case Else
                        Console.WriteLine("Unknown command " & args(1))
                        Return 2
                End Select
            Catch ex As Exception
                Console.WriteLine("Refused: " & ex.Message)
                Return 1
            End Try
            Return 0
        End Function
    End Module

End Namespace
