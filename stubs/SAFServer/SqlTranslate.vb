' Part of the SAF server stand-in: the one translation step from the T-SQL the module writes to
' SQLite's dialect, and the T-SQL functions registered on the connection.
Imports System.Globalization
Imports System.Text.RegularExpressions
Imports Microsoft.Data.Sqlite

Namespace Mellaria.SAF.Server

    Public Module SqlTranslate
        Private Const Opt As RegexOptions = RegexOptions.IgnoreCase

        Public Function Translate(ByVal pSQL As String) As String
            Dim s As String = pSQL
            s = Regex.Replace(s, "\s+with\s*\(\s*nolock\s*\)", "", Opt)
            s = Regex.Replace(s, "\bdbo\.", "", Opt)
            s = Regex.Replace(s, "(?<![\w'])N'", "'")
            s = Regex.Replace(s, "\bISNULL\s*\(", "IFNULL(", Opt)
            s = Regex.Replace(s, "IF\s+OBJECT_ID\s*\(\s*'([^']+)'\s*(,\s*'\w+'\s*)?\)\s+IS\s+NOT\s+NULL\s+DROP\s+TABLE\s+\w+", "DROP TABLE IF EXISTS $1", Opt)
            s = Regex.Replace(s, "cast\s*\(\s*'(\d{4}-\d\d-\d\d)T(\d\d:\d\d:\d\d)'\s+as\s+datetime\s*\)", "'$1 $2'", Opt)
            s = Regex.Replace(s, "\b(DATEADD|DATEDIFF)\s*\(\s*(\w+)\s*,", "$1('$2',", Opt)
            s = MoveTop(s)
            Return s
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

        Friend Function DateText(ByVal pDate As Date) As String
            Return pDate.ToString("yyyy-MM-dd HH:mm:ss", Inv)
        End Function

        ''' <summary>The T-SQL functions the module's SQL calls, on SQLite's connection.</summary>
        Public Sub RegisterFunctions(ByVal pConnection As SqliteConnection)
            pConnection.CreateFunction("GETDATE", Function() DateText(Now))
            pConnection.CreateFunction("YEAR", Function(d As Object) If(IsDBNull(d) OrElse d Is Nothing, CObj(DBNull.Value), ToDate(d).Year))
            pConnection.CreateFunction("MONTH", Function(d As Object) If(IsDBNull(d) OrElse d Is Nothing, CObj(DBNull.Value), ToDate(d).Month))
            pConnection.CreateFunction("DAY", Function(d As Object) If(IsDBNull(d) OrElse d Is Nothing, CObj(DBNull.Value), ToDate(d).Day))
            pConnection.CreateFunction("DATEADD", Function(part As String, n As Double, d As Object) DateText(DateAdd(Part(part), n, ToDate(d))))
            pConnection.CreateFunction("DATEDIFF", Function(part As String, a As Object, b As Object) CLng(DateDiff(Part(part), ToDate(a), ToDate(b))))
            pConnection.CreateFunction("LEN", Function(t As String) If(t, "").TrimEnd().Length)
            pConnection.CreateFunction("maxoftwo", Function(a As Double, b As Double) Math.Max(a, b))
        End Sub

        Private Function Part(ByVal pPart As String) As DateInterval
            Select Case pPart.ToLowerInvariant()
                Case "year", "yy", "yyyy" : Return DateInterval.Year
                Case "month", "mm", "m" : Return DateInterval.Month
                Case "week", "wk", "ww" : Return DateInterval.WeekOfYear
                Case "hour", "hh" : Return DateInterval.Hour
                Case "minute", "mi", "n" : Return DateInterval.Minute
                Case "second", "ss", "s" : Return DateInterval.Second
                Case Else : Return DateInterval.Day
            End Select
        End Function
    End Module

End Namespace
