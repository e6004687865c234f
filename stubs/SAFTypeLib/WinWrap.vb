' Stand-in for the WinWrap Basic script engine's BasicNoUIObj (an outside engine that is not
' rebuilt here): the members the wages module calls. It reads a module of parameterless
' Functions and Subs whose lines are "Name = expression", "Object.Add ""key"", expression" and
' "On Error Resume Next"; the expressions are handed on to NCalc. A function's name is its
' return variable, and a name in an expression calls the function of that name.
Imports System.Text.RegularExpressions
Imports NCalc

Namespace WinWrap.Basic
    Public Class BasicError
        Public Property Line As Integer
        Public Property Offset As Integer
        Public Property Text As String = ""
    End Class

    Public Class BasicNoUIObj
        Public Event DoEvents()
        Public Property Secret As Guid
        Public Property EventMode As Boolean
        Public Property Code As String = ""
        Public Property Run As Boolean
        Public ReadOnly Property [Error] As New BasicError

        Private ReadOnly mExtensions As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
        Private mFunctions As Dictionary(Of String, List(Of String))
        Private mReadCode As String

        Public Sub Initialize()
        End Sub
        Public Sub Shutdown()
        End Sub
        Public Sub Disconnect()
        End Sub

        ''' <summary>An object extension ("-SV.") makes the object reachable from script by its name; feature switches are taken as given.</summary>
        Public Sub AddExtension(ByVal pName As String, Optional ByVal pObject As Object = Nothing)
            If pObject IsNot Nothing Then mExtensions(pName.Trim("-"c, "."c)) = pObject
        End Sub

        ''' <summary>Reads Code into its functions; a line it can't read, or an expression that does not parse, sets Error.</summary>
        Public Function SyntaxCheck() As Boolean
            [Error].Line = 0 : [Error].Offset = 0 : [Error].Text = ""
            mFunctions = New Dictionary(Of String, List(Of String))(StringComparer.OrdinalIgnoreCase)
            mReadCode = Code
            Dim lLines As String() = Regex.Split(Code, "\r?\n")
            Dim lBody As List(Of String) = Nothing
            For i As Integer = 0 To lLines.Length - 1
                Dim lText As String = lLines(i).Trim()
                Dim lHead As Match = Regex.Match(lText, "^(Public\s+|Private\s+)?(Function|Sub)\s+(\w+)(\s*\(\s*\))?$", RegexOptions.IgnoreCase)
                Dim lExpression As String = Nothing
                If lHead.Success Then
                    lBody = New List(Of String)
                    mFunctions(lHead.Groups(3).Value) = lBody
                ElseIf Regex.IsMatch(lText, "^End\s+(Function|Sub)$", RegexOptions.IgnoreCase) Then
                    lBody = Nothing
                ElseIf lText = "" OrElse lText.StartsWith("'") OrElse (lBody Is Nothing AndAlso lText.StartsWith("Option ", StringComparison.OrdinalIgnoreCase)) Then
                ElseIf lBody IsNot Nothing AndAlso lText.Equals("On Error Resume Next", StringComparison.OrdinalIgnoreCase) Then
                    lBody.Add(lText)
                ElseIf lBody IsNot Nothing AndAlso Statement(lText, Nothing, Nothing, lExpression) AndAlso Not New Expression(ForNCalc(lExpression)).HasErrors() Then
                    lBody.Add(lText)
                Else
                    [Error].Line = i + 1
                    [Error].Offset = If(lExpression Is Nothing, 1, lLines(i).IndexOf(lExpression) + 1)
                    [Error].Text = "Syntax error"
                    Return False
                End If
            Next
            Return True
        End Function

        ''' <summary>The value of an expression over the running module's functions; Nothing, with Error.Text, when it fails.</summary>
        Public Function Evaluate(ByVal pExpression As String) As Object
            If mReadCode <> Code AndAlso Not SyntaxCheck() Then Return Nothing
            [Error].Text = ""
            Try
                Return Value(pExpression)
            Catch ex As Exception
                [Error].Text = ex.Message
                Return Nothing
            End Try
        End Function

        ' A body line: "Object.Add ""key"", expression" gives its object and key, "Name = expression" its name.
        Private Shared Function Statement(ByVal pLine As String, ByRef pTarget As String, ByRef pKey As String, ByRef pExpression As String) As Boolean
            Dim lMatch As Match = Regex.Match(pLine, "^(\w+)\.Add\s+""([^""]*)""\s*,\s*(.+)$", RegexOptions.IgnoreCase)
            If lMatch.Success Then
                pTarget = lMatch.Groups(1).Value : pKey = lMatch.Groups(2).Value : pExpression = lMatch.Groups(3).Value
                Return True
            End If
            lMatch = Regex.Match(pLine, "^(\w+)\s*=\s*(.+)$")
            If lMatch.Success Then pTarget = lMatch.Groups(1).Value : pExpression = lMatch.Groups(2).Value
            Return lMatch.Success
        End Function

        ' Basic's power operator and double-quoted texts in NCalc's notation.
        Private Shared Function ForNCalc(ByVal pExpression As String) As String
            Return Regex.Replace(pExpression.Replace("^", "**"), """([^""']*)""", "'$1'")
        End Function

        Private Function Value(ByVal pExpression As String) As Object
            Dim lExpression As New Expression(ForNCalc(pExpression), ExpressionOptions.IgnoreCaseAtBuiltInFunctions Or ExpressionOptions.DecimalAsDefault)
            AddHandler lExpression.EvaluateParameter, Sub(pName, pArgs) pArgs.Result = CallFunction(pName)
            AddHandler lExpression.EvaluateFunction, Sub(pName, pArgs)
                                                         If mFunctions.ContainsKey(pName) Then pArgs.Result = CallFunction(pName)
                                                     End Sub
            Return lExpression.Evaluate()
        End Function

        ' Runs a function of the module: its name is its return variable.
        Private Function CallFunction(ByVal pName As String) As Object
            If Not mFunctions.ContainsKey(pName) Then Throw New InvalidOperationException("Variable not defined: " & pName)
            Dim lResult As Object = Nothing, lResume As Boolean = False
            For Each lLine As String In mFunctions(pName)
                If lLine.Equals("On Error Resume Next", StringComparison.OrdinalIgnoreCase) Then lResume = True : Continue For
                Try
                    Dim lTarget As String = Nothing, lKey As String = Nothing, lExpression As String = Nothing
                    Statement(lLine, lTarget, lKey, lExpression)
                    If lKey IsNot Nothing Then
                        CallByName(mExtensions(lTarget), "Add", CallType.Method, lKey, Value(lExpression))
                    ElseIf lTarget.Equals(pName, StringComparison.OrdinalIgnoreCase) Then
                        lResult = Value(lExpression)
                    Else
                        Throw New InvalidOperationException("Variable not defined: " & lTarget)
                    End If
                Catch When lResume
                End Try
            Next
            Return lResult
        End Function
    End Class

    Public Module Util
        Public Sub DoEvents()
        End Sub
    End Module
End Namespace
