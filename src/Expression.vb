Option Compare Text
Imports System.Globalization
Imports Mellaria.SAF.SAFTypeLibNET

''' <summary>
''' Evaluates a formula: numbers, quoted texts, + - * / ^, comparisons (giving 1 or 0) and
''' brackets. Every name and function call goes back to the parser callback's ComputeFunction,
''' a bare name with no arguments. Arguments are handed on as their values' texts, so codes and
''' field names are written as quoted texts.
''' </summary>
Friend Class Expression

    ''' <summary>
    ''' Every name and function call in a formula is passed to this callback's ComputeFunction,
    ''' either as the bare name or as the name with its argument texts.
    ''' </summary>
    Private ReadOnly mCallback As ISAFParserCallback
    Private mText As String
    ''' <summary>
    ''' mText and mPos form the one cursor shared by all the parsing functions. Each function starts
    ''' reading at mPos and leaves it just past what it used. Evaluate resets both before each run.
    ''' </summary>
    Private mPos As Integer
    ''' <summary>
    ''' An empty text means the last Evaluate succeeded.
    ''' </summary>
    Private mErrMsg As String = ""

    ''' <summary>
    ''' Raised for syntax errors. Evaluate's catch also turns every other exception (parse failures,
    ''' overflow, callback errors) into mErrMsg.
    ''' </summary>
    Private Class FormulaException
        Inherits Exception
        Public Sub New(ByVal pMessage As String)
            MyBase.New(pMessage)
        End Sub
    End Class

    Public Sub New(ByVal pCallback As ISAFParserCallback)
        mCallback = pCallback
    End Sub

    Public ReadOnly Property IsError() As Boolean
        Get
            IsError = mErrMsg <> ""
        End Get
    End Property

    Public ReadOnly Property ErrMsg() As String
        Get
            ErrMsg = mErrMsg
        End Get
    End Property

    ''' <summary>
    ''' Parsing starts at Comparison, the loosest level, and the whole text must be used up. On
    ''' failure the result is Nothing and ErrMsg is set. For example, "1+" gives "Formula error at
    ''' position 3: Value expected", and an empty text fails at position 1.
    ''' </summary>
    Public Function Evaluate(ByVal pExpression As String) As Object
        mText = If(pExpression, "")
        mPos = 0
        mErrMsg = ""
        Try
            Dim lResult As ParserOB = Comparison()
            SkipSpaces()
            ' Catches leftover input, such as "1 2" or a second comparison like "1<2<3".
            If mPos < mText.Length Then Throw New FormulaException("Unexpected '" & mText.Substring(mPos, 1) & "'")
            ' A lone name at the top level is resolved here.
            Return ValueOf(lResult)
        Catch ex As Exception
            mErrMsg = "Formula error at position " & (mPos + 1) & ": " & ex.Message
            Return Nothing
        End Try
    End Function

    Private Sub SkipSpaces()
        Do While mPos < mText.Length AndAlso Char.IsWhiteSpace(mText(mPos))
            mPos += 1
        Loop
    End Sub

    ' Takes the operator at the current position when it is one of pOperators.
    Private Function TakeOperator(ByVal ParamArray pOperators() As String) As String
        SkipSpaces()
        For Each lOperator As String In pOperators
            ' Operators are listed longest first where they share a prefix. The match is ordinal
            ' whatever Option Compare says. When nothing matches, only spaces are consumed.
            If String.Compare(mText, mPos, lOperator, 0, lOperator.Length, StringComparison.Ordinal) = 0 Then
                mPos += lOperator.Length
                Return lOperator
            End If
        Next
        Return ""
    End Function

    Private Function NumberOf(ByVal pOB As ParserOB) As Decimal
        Dim lValue As Object = ValueOf(pOB)
        If lValue Is Nothing OrElse IsDBNull(lValue) Then Return 0
        ' Texts must parse under the invariant culture. A text such as "abc" throws, and Evaluate
        ' reports that throw as a formula error.
        If TypeOf lValue Is String Then Return Decimal.Parse(CStr(lValue), NumberStyles.Float, CultureInfo.InvariantCulture)
        Return Convert.ToDecimal(lValue, CultureInfo.InvariantCulture)
    End Function

    ' A name is asked for only when its value is needed.
    Private Function ValueOf(ByVal pOB As ParserOB) As Object
        ' A Counter of 1 marks a name that has not been resolved yet (see Primary). Setting
        ' Counter to 0 caches the value, so the callback runs at most once per name occurrence.
        If pOB.Counter = 1 Then
            pOB.Value = mCallback.ComputeFunction(pOB.Label)
            pOB.Counter = 0
        End If
        Return pOB.Value
    End Function

    Private Function Operand(ByVal pValue As Object) As ParserOB
        Operand = New ParserOB
        Operand.Value = pValue
    End Function

    ''' <summary>
    ''' Both sides are compared as numbers, so texts that are not numeric fail here.
    ''' </summary>
    Private Function Comparison() As ParserOB
        Comparison = Sum()
        Dim lOperator As String = TakeOperator("<=", ">=", "<>", "=", "<", ">")
        If lOperator = "" Then Exit Function
        Dim lLeft As Decimal = NumberOf(Comparison), lRight As Decimal = NumberOf(Sum())
        Dim lTrue As Boolean
        Select Case lOperator
            Case "<=" : lTrue = lLeft <= lRight
            Case ">=" : lTrue = lLeft >= lRight
            Case "<>" : lTrue = lLeft <> lRight
            Case "=" : lTrue = lLeft = lRight
            Case "<" : lTrue = lLeft < lRight
            Case Else : lTrue = lLeft > lRight
        End Select
        Comparison = Operand(If(lTrue, 1D, 0D))
    End Function

    Private Function Sum() As ParserOB
        Sum = Term()
        Do
            Select Case TakeOperator("+", "-")
                ' Texts are added as numbers, not joined: '2'+'3' gives 5.
                Case "+" : Sum = Operand(NumberOf(Sum) + NumberOf(Term()))
                Case "-" : Sum = Operand(NumberOf(Sum) - NumberOf(Term()))
                Case Else : Exit Function
            End Select
        Loop
    End Function

    Private Function Term() As ParserOB
        Term = Unary()
        Do
            Select Case TakeOperator("*", "/")
                Case "*" : Term = Operand(NumberOf(Term) * NumberOf(Unary()))
                Case "/"
                    Dim lLeft As Decimal = NumberOf(Term), lRight As Decimal = NumberOf(Unary())
                    ' Checked first so that the error reads "Division by zero".
                    If lRight = 0 Then Throw New FormulaException("Division by zero")
                    Term = Operand(lLeft / lRight)
                Case Else : Exit Function
            End Select
        Loop
    End Function

    ' As in Basic, ^ binds tighter than a sign and groups left to right: -2^2 is -4, 2^3^2 is 64.
    Private Function Power() As ParserOB
        Power = Primary()
        Do While TakeOperator("^") <> ""
            ' Only a minus may follow ^, so 2^-1 gives 0.5. The power is taken in Double; NaN or
            ' infinite results, such as (-8)^0.5, fail in CDec.
            Power = Operand(CDec(Math.Pow(NumberOf(Power), NumberOf(If(TakeOperator("-") <> "", Operand(-NumberOf(Primary())), Primary())))))
        Loop
    End Function

    ''' <summary>
    ''' The function recurses, so --3 gives 3. The sign covers the whole power that follows it.
    ''' </summary>
    Private Function Unary() As ParserOB
        Select Case TakeOperator("-", "+")
            Case "-" : Return Operand(-NumberOf(Unary()))
            Case "+" : Return Operand(NumberOf(Unary()))
        End Select
        Return Power()
    End Function

    Private Function Primary() As ParserOB
        SkipSpaces()
        If mPos >= mText.Length Then Throw New FormulaException("Value expected")
        Dim lChar As Char = mText(mPos)
        Dim lStart As Integer = mPos
        If lChar = "("c Then
            mPos += 1
            Primary = Comparison()
            If TakeOperator(")") = "" Then Throw New FormulaException("')' expected")
        ElseIf lChar = """"c OrElse lChar = "'"c Then
            Dim lEnd As Integer = mText.IndexOf(lChar, mPos + 1)
            If lEnd < 0 Then Throw New FormulaException("Unclosed text")
            Primary = Operand(mText.Substring(mPos + 1, lEnd - mPos - 1))
            mPos = lEnd + 1
        ElseIf Char.IsDigit(lChar) OrElse lChar = "."c Then
            ' Only digits and dots are collected, so literals have no exponent or sign. "1.2.3"
            ' fails in Decimal.Parse.
            Do While mPos < mText.Length AndAlso (Char.IsDigit(mText(mPos)) OrElse mText(mPos) = "."c)
                mPos += 1
            Loop
            Primary = Operand(Decimal.Parse(mText.Substring(lStart, mPos - lStart), CultureInfo.InvariantCulture))
        ElseIf Char.IsLetter(lChar) OrElse lChar = "_"c Then
            ' Dots are allowed after the first character, so a name like Table.Field stays one
            ' name.
            Do While mPos < mText.Length AndAlso (Char.IsLetterOrDigit(mText(mPos)) OrElse mText(mPos) = "_"c OrElse mText(mPos) = "."c)
                mPos += 1
            Loop
            Dim lName As String = mText.Substring(lStart, mPos - lStart)
            ' A name with no bracket is resolved later, in ValueOf, and only if its value is
            ' needed.
            If TakeOperator("(") = "" Then
                Primary = New ParserOB
                Primary.Label = lName
                Primary.Counter = 1
            Else
                Dim lArgs As New List(Of String)
                If TakeOperator(")") = "" Then
                    Do
                        Dim lArg As ParserOB = Comparison()
                        ' Each argument is evaluated right away and handed on as invariant text;
                        ' for example, 1/4 becomes "0.25". An empty argument, as in f(1,), fails
                        ' with "Value expected".
                        lArgs.Add(Convert.ToString(ValueOf(lArg), CultureInfo.InvariantCulture))
                        If TakeOperator(")") <> "" Then Exit Do
                        If TakeOperator(",", ";") = "" Then Throw New FormulaException("',' or ')' expected")
                    Loop
                End If
                Primary = Operand(mCallback.ComputeFunction(lName, lArgs.ToArray()))
            End If
        Else
            Throw New FormulaException("Unexpected '" & lChar & "'")
        End If
    End Function

End Class
