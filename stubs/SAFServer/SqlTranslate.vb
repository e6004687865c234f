' Part of the SAF server stand-in: the one translation step from the T-SQL the module writes to
' SQLite's dialect, and the T-SQL functions registered on the connection.
Imports System.Globalization
Imports System.Text.RegularExpressions
Imports Microsoft.Data.Sqlite

Namespace Mellaria.SAF.Server

    ''' <summary>
    ''' Rewrites T-SQL text into SQLite's dialect through a fixed series of regex replacements, then
    ''' structural rewrites of PIVOT, TOP, UPDATE ... FROM and DELETE ... FROM, in that order. It
    ''' also registers .NET functions named after T-SQL ones on a SQLite connection. Outside keeps
    ''' quoted literals out of most rules, and TopLevel finds keywords outside brackets and quotes.
    ''' Dates pass between SQL and these functions as 'yyyy-MM-dd HH:mm:ss' text.
    ''' </summary>
    Public Module SqlTranslate
        Private Const Opt As RegexOptions = RegexOptions.IgnoreCase

        Public Function Translate(ByVal pSQL As String) As String
            Dim s As String = pSQL
            s = Regex.Replace(s, "\s+with\s*\(\s*nolock\s*\)", "", Opt)
            s = Regex.Replace(s, "\bdbo\.", "", Opt)
            s = Regex.Replace(s, "(?<![\w'])N'", "'")
            s = Outside(s, "\bISNULL\s*\(", "IFNULL(", Opt)
            s = Regex.Replace(s, "IF\s+OBJECT_ID\s*\(\s*'([^']+)'\s*(,\s*'\w+'\s*)?\)\s+IS\s+NOT\s+NULL\s+DROP\s+TABLE\s+\w+", "DROP TABLE IF EXISTS $1", Opt)
            s = Regex.Replace(s, "cast\s*\(\s*'(\d{4}-\d\d-\d\d)T(\d\d:\d\d:\d\d)'\s+as\s+datetime\s*\)", "'$1 $2'", Opt)
            s = Regex.Replace(s, "'(\d{4}-\d\d-\d\d)'", "'$1 00:00:00'")
            s = Regex.Replace(s, "'(\d{4}-\d\d-\d\d)T(\d\d:\d\d:\d\d)'", "'$1 $2'")
            s = Outside(s, "\bmoney\b(?!\s+REAL)", "MONEY REAL", Opt)
            s = Outside(s, "cast\s*\(\s*([\w.]*Date\w*)\s+as\s+(big)?int\s*\)", "CAST(julianday($1)-julianday('1900-01-01') AS INTEGER)", Opt)
            s = Outside(s, "\b(DATEADD|DATEDIFF|DATEPART)\s*\(\s*(\w+)\s*,", "$1('$2',", Opt)
            s = Outside(s, "(DATEADD(\((?>[^()]+|(?<o>\()|(?<-o>\)))*(?(o)(?!))\)))\s*([-+])\s*(\d+)(?![\d.])", "DATEADD('d',$3$4,$1)", Opt)
            s = Outside(s, "\b([\w.]*Date)\s*([-+])\s*(\d+)(?![\d.])", "DATEADD('d',$2$3,$1)", Opt)
            s = Outside(s, "\b([\w.]*Date)\s*-\s*\(\s*DATEPART\('d',\s*\1\s*\)\s*\)\s*\+\s*1", "DATEADD('d',1-DAY($1),$1)", Opt)
            ' Division by a whole literal becomes real division, so 7/2 gives 3.5 here, where
            ' T-SQL's integer division gives 3.
            s = Outside(s, "/\s*(\d+)(?![\d.\w])", "/$1.0")
            s = Regex.Replace(s, "\)\s*\r?\n\s*\r?\n\s*(create|drop)\b", ");" & vbCrLf & "$1", Opt)
            s = Regex.Replace(s, "('(?:[^']|'')*')\s*\+(?!\s*\d)", "$1 ||")
            s = Regex.Replace(s, "(?<![\d\s])\s*\+\s*('(?:[^']|'')*')", " || $1")
            s = Pivot(s)
            s = MoveTop(s)
            s = UpdateFrom(s)
            s = DeleteFrom(s)
            Return s
        End Function

        ' A rule for the SQL's own text: the quoted texts stay as written.
        Private Function Outside(ByVal s As String, ByVal pPattern As String, ByVal pReplacement As String, Optional ByVal pOptions As RegexOptions = RegexOptions.None) As String
            Return Regex.Replace(s, "(?<text>'(?:[^']|'')*')|" & pPattern, Function(m) If(m.Groups("text").Success, m.Value, m.Result(pReplacement)), pOptions)
        End Function

        ' Where a keyword stands outside brackets and quotes, from pStart on; -1 if nowhere.
        Private Function TopLevel(ByVal s As String, ByVal pKeyword As String, ByVal pStart As Integer) As Integer
            Dim lDepth As Integer = 0, lQuote As Boolean = False
            For i As Integer = pStart To s.Length - pKeyword.Length
                Dim c As Char = s(i)
                If c = "'"c Then lQuote = Not lQuote
                If lQuote Then Continue For
                If c = "("c Then lDepth += 1
                If c = ")"c Then lDepth -= 1
                If lDepth = 0 AndAlso String.Compare(s, i, pKeyword, 0, pKeyword.Length, StringComparison.OrdinalIgnoreCase) = 0 AndAlso
                   (Not Char.IsLetter(pKeyword(0)) OrElse ((i = 0 OrElse Not Char.IsLetterOrDigit(s(i - 1))) AndAlso (i + pKeyword.Length = s.Length OrElse Not Char.IsLetterOrDigit(s(i + pKeyword.Length))))) Then Return i
            Next
            Return -1
        End Function

        ' The table an alias stands for in a FROM clause.
        Private Function TableOf(ByVal pFrom As String, ByVal pAlias As String) As String
            For Each m As Match In Regex.Matches(" " & pFrom, "[\s,](\w+)\s+(?:AS\s+)?" & pAlias & "\b", Opt)
                If Not Regex.IsMatch(m.Groups(1).Value, "^(JOIN|FROM|ON|AND|OR|WHERE|SELECT)$", Opt) Then Return m.Groups(1).Value
            Next
            Return pAlias
        End Function

        ' UPDATE a SET ... FROM t a JOIN ... WHERE w: the FROM keeps its tables as they are, and
        ' the row updated is the one the FROM's a stands on.
        Private Function UpdateFrom(ByVal s As String) As String
            Dim m As Match = Regex.Match(s, "^\s*UPDATE\s+(\w+)\s+SET\s", Opt)
            If Not m.Success Then Return s
            Dim lFromAt As Integer = TopLevel(s, "FROM", m.Index + m.Length)
            If lFromAt < 0 Then Return s
            Dim lAlias As String = m.Groups(1).Value
            Dim lSet As String = Regex.Replace(s.Substring(m.Index + m.Length, lFromAt - m.Index - m.Length), "(^|,)(\s*)" & lAlias & "\.", "$1$2", Opt)
            Dim lFrom As String = s.Substring(lFromAt + 4), lWhere As String = ""
            Dim lWhereAt As Integer = TopLevel(lFrom, "WHERE", 0)
            If lWhereAt >= 0 Then lWhere = " AND (" & lFrom.Substring(lWhereAt + 5) & ")" : lFrom = lFrom.Substring(0, lWhereAt)
            ' The values are read in a subquery, where bare names are the FROM's columns.
            Dim lTargets As New List(Of String), lValues As New List(Of String), lStart As Integer = 0
            Do
                Dim lComma As Integer = TopLevel(lSet, ",", lStart), lPart As String = lSet.Substring(lStart, If(lComma < 0, lSet.Length, lComma) - lStart)
                lTargets.Add(lPart.Substring(0, lPart.IndexOf("="c)).Trim()) : lValues.Add(lPart.Substring(lPart.IndexOf("="c) + 1))
                If lComma < 0 Then Exit Do
                lStart = lComma + 1
            Loop
            Return "UPDATE " & TableOf(lFrom, lAlias) & " AS upd_ SET (" & String.Join(", ", lTargets) & ") = (SELECT " & String.Join(", ", lValues) & " FROM " & lFrom & " WHERE upd_.rowid=" & lAlias & ".rowid" & lWhere & ")" &
                " WHERE upd_.rowid IN (SELECT " & lAlias & ".rowid FROM " & lFrom & " WHERE 1=1" & lWhere & ")"
        End Function

        ' DELETE a FROM t a JOIN ... WHERE w: the rows of t that the FROM's a stands on.
        Private Function DeleteFrom(ByVal s As String) As String
            Dim m As Match = Regex.Match(s, "^\s*DELETE\s+(?!FROM\b)(\w+)\s+FROM\s+(.*)$", Opt Or RegexOptions.Singleline)
            If Not m.Success Then Return s
            Return "DELETE FROM " & TableOf(m.Groups(2).Value, m.Groups(1).Value) & " WHERE rowid IN (SELECT " & m.Groups(1).Value & ".rowid FROM " & m.Groups(2).Value & ")"
        End Function

        ' (SELECT ... FROM ...) X PIVOT (AGG(v) FOR k IN (K1, ...)) AS A: the subquery's other
        ' columns grouped, with a column AGG(CASE WHEN k='K1' THEN v END) AS K1 for each key.
        Private Function Pivot(ByVal s As String) As String
            Return Regex.Replace(s, "\((?<sub>(?>[^()]+|\((?<d>)|\)(?<-d>))*(?(d)(?!)))\)\s*(?<x>\w+)\s+pivot\s*\(\s*(?<agg>\w+)\s*\(\s*(?<v>\w+)\s*\)\s+for\s+(?<k>\w+)\s+in\s*\((?<keys>[^)]*)\)\s*\)\s*as\s+(?<a>\w+)",
                Function(m)
                    Dim lSub As String = m.Groups("sub").Value, lGroup As New List(Of String), lStart As Integer = lSub.IndexOf("select", StringComparison.OrdinalIgnoreCase) + 6
                    Dim lList As String = lSub.Substring(lStart, TopLevel(lSub, "from", lStart) - lStart)
                    Do
                        Dim lComma As Integer = TopLevel(lList, ",", 0)
                        Dim lName As String = Regex.Match(If(lComma < 0, lList, lList.Substring(0, lComma)), "(\w+)\s*$").Groups(1).Value
                        If Not lName.Equals(m.Groups("k").Value, StringComparison.OrdinalIgnoreCase) AndAlso Not lName.Equals(m.Groups("v").Value, StringComparison.OrdinalIgnoreCase) Then lGroup.Add(lName)
                        If lComma < 0 Then Exit Do
                        lList = lList.Substring(lComma + 1)
                    Loop
                    Dim lColumns As New List(Of String)(lGroup)
                    For Each lKey As String In m.Groups("keys").Value.Split(","c)
                        lColumns.Add(m.Groups("agg").Value & "(CASE WHEN " & m.Groups("k").Value & "='" & lKey.Trim() & "' THEN " & m.Groups("v").Value & " END) AS " & lKey.Trim())
                    Next
                    Return "(SELECT " & String.Join(", ", lColumns) & " FROM (" & lSub & ") " & m.Groups("x").Value & " GROUP BY " & String.Join(", ", lGroup) & ") AS " & m.Groups("a").Value
                End Function, Opt)
        End Function

        ' SELECT [DISTINCT] TOP n ... becomes SELECT [DISTINCT] ... LIMIT n, the LIMIT closing the
        ' SELECT's own bracket level.
        Private Function MoveTop(ByVal s As String) As String
            Do
                Dim m As Match = Regex.Match(s, "\bSELECT(\s+DISTINCT)?\s+TOP\s+\(?(\d+)\)?\s", Opt)
                If Not m.Success Then Return s
                Dim lDepth As Integer = 0, lEnd As Integer = s.Length, lQuote As Boolean = False
                For i As Integer = m.Index + m.Length To s.Length - 1
                    Dim c As Char = s(i)
                    If c = "'"c Then lQuote = Not lQuote
                    If lQuote Then Continue For
                    If c = "("c Then lDepth += 1
                    If c = ")"c Then
                        If lDepth = 0 Then lEnd = i : Exit For
                        lDepth -= 1
                    End If
                Next
                s = s.Substring(0, m.Index) & "SELECT" & m.Groups(1).Value & " " & s.Substring(m.Index + m.Length, lEnd - m.Index - m.Length) & " LIMIT " & m.Groups(2).Value & s.Substring(lEnd)
            Loop
        End Function

        Private ReadOnly Inv As CultureInfo = CultureInfo.InvariantCulture

        Friend Function ToDate(ByVal pValue As Object) As Date
            If pValue Is Nothing OrElse IsDBNull(pValue) Then Return Date.FromOADate(0)
            If TypeOf pValue Is String Then Return Date.Parse(CStr(pValue), Inv)
            If TypeOf pValue Is Double OrElse TypeOf pValue Is Long Then Return Date.FromOADate(CDbl(pValue))
            Return CDate(pValue)
        End Function

        ' A date in SQL, where a number counts days from 1900-01-01 as T-SQL's datetime does.
        Private Function SqlDate(ByVal pValue As Object) As Date
            If TypeOf pValue Is Double OrElse TypeOf pValue Is Long Then Return New Date(1900, 1, 1).AddDays(CDbl(pValue))
            Return ToDate(pValue)
        End Function

        Friend Function DateText(ByVal pDate As Date) As String
            Return pDate.ToString("yyyy-MM-dd HH:mm:ss", Inv)
        End Function

        ''' <summary>The T-SQL functions the module's SQL calls, on SQLite's connection.</summary>
        Public Sub RegisterFunctions(ByVal pConnection As SqliteConnection)
            ' Gives text to the second, where T-SQL's GETDATE returns a datetime with fractional
            ' seconds.
            pConnection.CreateFunction("GETDATE", Function() DateText(Now))
            pConnection.CreateFunction("YEAR", Function(d As Object) If(IsDBNull(d) OrElse d Is Nothing, CObj(DBNull.Value), ToDate(d).Year))
            pConnection.CreateFunction("MONTH", Function(d As Object) If(IsDBNull(d) OrElse d Is Nothing, CObj(DBNull.Value), ToDate(d).Month))
            pConnection.CreateFunction("DAY", Function(d As Object) If(IsDBNull(d) OrElse d Is Nothing, CObj(DBNull.Value), ToDate(d).Day))
            ' A NULL date goes through SqlDate to 1899-12-30 and gets n added to it, where T-SQL's
            ' DATEADD returns NULL. DATEDIFF below turns a NULL into the same date.
            pConnection.CreateFunction("DATEADD", Function(part As String, n As Double, d As Object) DateText(DateAdd(IntervalOf(part), n, SqlDate(d))))
            pConnection.CreateFunction("DATEPART", Function(part As String, d As Object) DatePart(IntervalOf(part), SqlDate(d), FirstDayOfWeek.Sunday))
            pConnection.CreateFunction("DATEDIFF", Function(part As String, a As Object, b As Object) CLng(DateDiff(IntervalOf(part), ToDate(a), ToDate(b))))
            ' LEN(NULL) gives 0 here, where T-SQL gives NULL.
            pConnection.CreateFunction("LEN", Function(t As String) If(t, "").TrimEnd().Length)
            ' A negative length gives an empty text here and in RIGHT, where T-SQL raises an
            ' error.
            pConnection.CreateFunction("LEFT", Function(t As String, n As Integer) If(t Is Nothing, Nothing, Strings.Left(t, Math.Max(n, 0))))
            pConnection.CreateFunction("RIGHT", Function(t As String, n As Integer) If(t Is Nothing, Nothing, Strings.Right(t, Math.Max(n, 0))))
            pConnection.CreateFunction("ISNUMERIC", Function(v As Object) If(v IsNot Nothing AndAlso Not IsDBNull(v) AndAlso IsNumeric(v), 1, 0))
            pConnection.CreateFunction("maxoftwo", Function(a As Double, b As Double) Math.Max(a, b))
        End Sub

        Private Function IntervalOf(ByVal pPart As String) As DateInterval
            Select Case pPart.ToLowerInvariant()
                Case "year", "yy", "yyyy" : Return DateInterval.Year
                Case "month", "mm", "m" : Return DateInterval.Month
                Case "week", "wk", "ww" : Return DateInterval.WeekOfYear
                Case "hour", "hh" : Return DateInterval.Hour
                Case "minute", "mi", "n" : Return DateInterval.Minute
                Case "second", "ss", "s" : Return DateInterval.Second
                ' Any other part, such as quarter or weekday, counts as days here, unlike T-SQL,
                ' where DATEPART(quarter, ...) gives the quarter.
                Case Else : Return DateInterval.Day
            End Select
        End Function
    End Module

End Namespace
