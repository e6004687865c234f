' Stand-in for the WinWrap Basic script engine's BasicNoUIObj (an outside engine that is not
' rebuilt here): the members the wages module calls. It reads a module of parameterless
' Functions and Subs whose lines are "Name = expression", "Object.Add ""key"", expression" and
' "On Error Resume Next"; the expressions are worked out as Basic does (BasicExpression below).
' A function's name is its return variable, and a name in an expression calls the function of
' that name.
Imports System.Text.RegularExpressions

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

        ''' <summary>
        ''' Initialize, Shutdown and Disconnect do nothing in this stub, whereas the WinWrap Basic
        ''' object sets up and releases its engine in them.
        ''' </summary>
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

        ''' <summary>Reads Code into its functions; a line it can't read, or an expression that does not parse, sets Error. A clean read leaves Error as it is, so a failed Evaluate keeps its reason.</summary>
        Public Function SyntaxCheck() As Boolean
            mFunctions = New Dictionary(Of String, List(Of String))(StringComparer.OrdinalIgnoreCase)
            mReadCode = Code
            Dim lLines As String() = Regex.Split(Code, "\r?\n")
            Dim lBody As List(Of String) = Nothing
            ' This stub reads only these line forms: Function and Sub headers, End lines, blank
            ' and comment lines, Option lines outside a body, On Error Resume Next, and the two
            ' statement forms. Dim, If, loops and any other Basic statement give Syntax error
            ' here, while the real engine compiles them.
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
                ElseIf lBody IsNot Nothing AndAlso Statement(lText, Nothing, Nothing, lExpression) AndAlso BasicExpression.Reads(lExpression) Then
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
            [Error].Line = 0 : [Error].Offset = 0 : [Error].Text = ""
            If mReadCode <> Code AndAlso Not SyntaxCheck() Then Return Nothing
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

        Private Function Value(ByVal pExpression As String) As Object
            Return New BasicExpression(Me, pExpression).Value()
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
                        ' Assigning any name other than the function's own fails here, because
                        ' this stub keeps no local variables. Basic would allow a declared or
                        ' implicit local.
                        Throw New InvalidOperationException("Variable not defined: " & lTarget)
                    End If
                Catch When lResume
                End Try
            Next
            Return lResult
        End Function

        ' One expression, read and worked out at once in Basic's order: Or Xor, And, Not,
        ' comparisons (True is -1), &, + -, Mod, \, * /, a sign, ^ (left to right), then brackets,
        ' numbers, "texts", the module's functions (Name or Name()) and IIf, Int, Fix, Abs, Sgn,
        ' Round. Without an engine it is only read.
        Private Class BasicExpression
            Private Shared ReadOnly Levels As String()() = {New String() {"Or", "Xor"}, New String() {"And"}, New String() {"Not"}, New String() {"<>", "<=", ">=", "=", "<", ">"}, New String() {"&"}, New String() {"+", "-"}, New String() {"Mod"}, New String() {"\"}, New String() {"*", "/"}}
            Private ReadOnly mEngine As BasicNoUIObj
            Private ReadOnly mTokens As New List(Of String)
            Private mPos As Integer

            Public Sub New(ByVal pEngine As BasicNoUIObj, ByVal pText As String)
                mEngine = pEngine
                For Each lMatch As Match In Regex.Matches(pText, "\d+\.?\d*|\.\d+|""[^""]*""|[A-Za-z_]\w*|<>|<=|>=|\S")
                    mTokens.Add(lMatch.Value)
                Next
            End Sub

            Public Shared Function Reads(ByVal pText As String) As Boolean
                Try
                    Call New BasicExpression(Nothing, pText).Value()
                    Return True
                Catch
                    Return False
                End Try
            End Function

            Public Function Value() As Object
                Value = Level(0)
                If mPos < mTokens.Count Then Throw New InvalidOperationException("Expecting end of expression: " & mTokens(mPos))
            End Function

            Private Function Take(ByVal pToken As String) As Boolean
                Take = mPos < mTokens.Count AndAlso String.Equals(mTokens(mPos), pToken, StringComparison.OrdinalIgnoreCase)
                If Take Then mPos += 1
            End Function

            Private Function Level(ByVal pLevel As Integer) As Object
                If pLevel = Levels.Length Then
                    If Take("-") Then Return Apply("-", 0D, Level(pLevel))
                    If Take("+") Then Return Level(pLevel)
                    Level = Primary()
                    Do While Take("^")
                        Level = Apply("^", Level, If(Take("-"), Apply("-", 0D, Primary()), Primary()))
                    Loop
                    Return Level
                End If
                If Levels(pLevel)(0) = "Not" Then Return If(Take("Not"), Apply("Not", Level(pLevel), 0D), Level(pLevel + 1))
                Level = Level(pLevel + 1)
                Do
                    Dim lOperator As String = Array.Find(Levels(pLevel), Function(o) Take(o))
                    If lOperator Is Nothing Then Return Level
                    Level = Apply(lOperator, Level, Level(pLevel + 1))
                Loop
            End Function

            Private Function Primary() As Object
                If mPos >= mTokens.Count Then Throw New InvalidOperationException("Expecting expression")
                Dim lToken As String = mTokens(mPos)
                mPos += 1
                If lToken = "(" Then
                    Primary = Level(0)
                    If Not Take(")") Then Throw New InvalidOperationException("Expecting )")
                ElseIf lToken.StartsWith("""") AndAlso lToken.Length > 1 Then
                    Return lToken.Substring(1, lToken.Length - 2)
                ElseIf Char.IsDigit(lToken(0)) OrElse lToken(0) = "."c Then
                    ' Number literals are Decimal here, so 0.1 * 3 is exactly 0.3. Basic reads
                    ' such a literal as a Double and works in binary floating point.
                    Return Decimal.Parse(lToken, Globalization.CultureInfo.InvariantCulture)
                ElseIf Char.IsLetter(lToken(0)) OrElse lToken(0) = "_"c Then
                    Dim lArgs As New List(Of Object)
                    If Take("(") AndAlso Not Take(")") Then
                        Do
                            lArgs.Add(Level(0))
                        Loop While Take(",")
                        If Not Take(")") Then Throw New InvalidOperationException("Expecting )")
                    End If
                    If mEngine Is Nothing Then Return 0D
                    Select Case If(lArgs.Count = 0, "", lToken.ToUpperInvariant())
                        Case "IIF" : Return If(Number(lArgs(0)) <> 0, lArgs(1), lArgs(2))
                        Case "INT" : Return Math.Floor(Number(lArgs(0)))
                        Case "FIX" : Return Math.Truncate(Number(lArgs(0)))
                        Case "ABS" : Return Math.Abs(Number(lArgs(0)))
                        Case "SGN" : Return CDec(Math.Sign(Number(lArgs(0))))
                        Case "ROUND" : Return Math.Round(Number(lArgs(0)), If(lArgs.Count > 1, CInt(Number(lArgs(1))), 0))
                        Case "" : Return mEngine.CallFunction(lToken)
                    End Select
                    Throw New InvalidOperationException("Sub or Function not defined: " & lToken)
                Else
                    Throw New InvalidOperationException("Syntax error: " & lToken)
                End If
            End Function

            Private Shared Function Number(ByVal pValue As Object) As Decimal
                If pValue Is Nothing Then Return 0D
                If TypeOf pValue Is String Then Return Decimal.Parse(CStr(pValue), Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture)
                Return Convert.ToDecimal(pValue)
            End Function

            Private Function Apply(ByVal pOperator As String, ByVal pLeft As Object, ByVal pRight As Object) As Object
                If mEngine Is Nothing Then Return 0D
                Select Case pOperator.ToUpperInvariant()
                    ' Here & and Number convert with the invariant culture, whereas Basic converts
                    ' between numbers and text with the locale's decimal separator.
                    Case "&" : Return Convert.ToString(pLeft, Globalization.CultureInfo.InvariantCulture) & Convert.ToString(pRight, Globalization.CultureInfo.InvariantCulture)
                    Case "+" : If TypeOf pLeft Is String AndAlso TypeOf pRight Is String Then Return CStr(pLeft) & CStr(pRight) Else Return Number(pLeft) + Number(pRight)
                    Case "-" : Return Number(pLeft) - Number(pRight)
                    Case "*" : Return Number(pLeft) * Number(pRight)
                    Case "/" : If Number(pRight) = 0 Then Throw New DivideByZeroException("Division by zero") Else Return Number(pLeft) / Number(pRight)
                    Case "\" : Return CDec(CLng(Number(pLeft)) \ CLng(Number(pRight)))
                    Case "MOD" : Return CDec(CLng(Number(pLeft)) Mod CLng(Number(pRight)))
                    Case "^" : Return CDec(Math.Pow(CDbl(Number(pLeft)), CDbl(Number(pRight))))
                    Case "NOT" : Return CDec(Not CLng(Number(pLeft)))
                    Case "AND" : Return CDec(CLng(Number(pLeft)) And CLng(Number(pRight)))
                    Case "OR" : Return CDec(CLng(Number(pLeft)) Or CLng(Number(pRight)))
                    Case "XOR" : Return CDec(CLng(Number(pLeft)) Xor CLng(Number(pRight)))
                End Select
                Dim lOrder As Integer = If(TypeOf pLeft Is String AndAlso TypeOf pRight Is String, Math.Sign(String.CompareOrdinal(CStr(pLeft), CStr(pRight))), Number(pLeft).CompareTo(Number(pRight)))
                Return If((lOrder < 0 AndAlso pOperator.Contains("<")) OrElse (lOrder > 0 AndAlso pOperator.Contains(">")) OrElse (lOrder = 0 AndAlso pOperator.Contains("=")), -1D, 0D)
            End Function
        End Class
    End Class

    Public Module Util
        Public Sub DoEvents()
        End Sub
    End Module
End Namespace
