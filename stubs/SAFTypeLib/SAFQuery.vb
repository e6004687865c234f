' Stand-in for the maker's shared query engine (SAFQuery), which the module hands the names of
' its own query, row and output tables: the members the wages module calls, doing the work its
' callers need over the host's interfaces.
Imports System.Globalization
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib

Namespace Mellaria.SAF.ServFunctions
    Public Module SAFQuery

        Public Structure QueryInfo
            Public HeaderTable As String
            Public RowTable As String
            Public RowIDField As String
            Public OutputTable As String
            Public OutputDelete As String
            Public QueryTable As String
            Public QueryRowTable As String
            Public QueryIDField As String
            Public StatmTable As String
            Public StatmIDField As String
            Public SortTable As String
            Public SortIDField As String
            Public FilterRenamed As String
            Public ConstFields As Object
        End Structure

        Private Const RowAlias As String = "RW1"
        Private Const HeaderAlias As String = "HD1"

        Private Function Columns(ByVal pConnect As ISAFConnect, ByVal pTable As String) As List(Of String)
            Columns = New List(Of String)
            Dim lRS As ISAFObject = pConnect.Parent.InitObject("SELECT name FROM pragma_table_info('" & pTable & "')")
            Do While Not lRS.EOF
                Columns.Add(CStr(lRS.Field("name")))
                lRS.NextRec()
            Loop
        End Function

        ' The SQL condition of the condition rows: Field, Condition and Argument, joined by AND
        ' unless a row's Condition is Or; brackets and EXISTS take their text as it is; a +-, DB-CR
        ' or HAVING row, whose working no caller shows, refuses the list by name.
        Private Function Conditions(ByVal pConnect As ISAFConnect, ByVal pSQL As String, ByVal pRowColumns As List(Of String)) As String
            Dim lWhere As String = "", lJoin As String = ""
            Dim lRS As ISAFObject = pConnect.Parent.InitObject(pSQL)
            Do While Not lRS.EOF
                Dim lField As String = Trim(CStr(lRS.Field("Field") & "")), lCondition As String = Trim(CStr(lRS.Field("Condition") & ""))
                Dim lArgument As String = Trim(CStr(lRS.Field("Argument") & ""))
                Dim lColumn As String = If(pRowColumns.Exists(Function(c) String.Equals(c, lField, StringComparison.OrdinalIgnoreCase)), RowAlias, HeaderAlias) & "." & lField
                Select Case lCondition.ToUpperInvariant()
                    Case "OR"
                        If lWhere <> "" Then lJoin = " OR "
                    Case "("
                        lWhere &= If(lWhere = "" OrElse lWhere.EndsWith("("), "", If(lJoin = "", " AND ", lJoin)) & "(" : lJoin = ""
                    Case ")"
                        lWhere &= ")"
                    Case "+-", "DB-CR", "HAVING"
                        Throw New NotSupportedException("The query stand-in can't carry the condition " & lCondition)
                    Case Else
                        Dim lPart As String
                        If lCondition.ToUpperInvariant().Contains("EXISTS") Then
                            lPart = lCondition & " (" & lArgument & ")"
                        ElseIf lCondition.ToUpperInvariant().EndsWith("IN") Then
                            lPart = lColumn & " " & lCondition & " (" & lArgument & ")"
                        ElseIf IsNumeric(lArgument) Then
                            lPart = lColumn & " " & lCondition & " " & CDec(lArgument).ToString(CultureInfo.InvariantCulture)
                        Else
                            lPart = lColumn & " " & lCondition & " N'" & Replace(lArgument, "'", "''") & "'"
                        End If
                        lWhere &= If(lWhere = "" OrElse lWhere.EndsWith("("), "", If(lJoin = "", " AND ", lJoin)) & lPart : lJoin = ""
                End Select
                lRS.NextRec()
            Loop
            Return lWhere
        End Function

        ''' <summary>
        ''' Runs a query list: the rows of pInfo.RowTable (joined to their header) that meet the
        ''' list's condition rows, the statement row's conditions and the filters. With SumFields
        ''' the totals come back in SumFields/n/Value, with SQLOnly the SELECT in SQL; else the rows
        ''' are written to pInfo.OutputTable for the current user.
        ''' </summary>
        Public Function MakeQuery(ByVal pConnect As ISAFConnect, ByRef pInfo As QueryInfo, ByVal pParams As ISAFParams) As Object
            Dim lQueryID As Object = ParamsValue(pParams, "ID", "1")
            Dim lRowColumns As List(Of String) = Columns(pConnect, pInfo.RowTable)
            Dim lWhere As String = Conditions(pConnect, "SELECT * FROM " & pInfo.QueryRowTable & " WHERE " & pInfo.QueryIDField & "=" & CLng(lQueryID) & " ORDER BY SortNo", lRowColumns)
            If pInfo.StatmTable <> "" AndAlso CLng(Val(ParamsValue(pParams, pInfo.StatmIDField) & "")) <> 0 Then
                Dim lStatm As String = Conditions(pConnect, "SELECT * FROM " & pInfo.StatmTable & " WHERE " & pInfo.StatmIDField & "=" & CLng(ParamsValue(pParams, pInfo.StatmIDField)) & " ORDER BY SortNo", lRowColumns)
                If lStatm <> "" Then lWhere = If(lWhere = "", "", "(" & lWhere & ") AND ") & "(" & lStatm & ")"
            End If
            Dim lRenamed As String = Replace(Replace(pInfo.FilterRenamed & "", "<ROW_ALIAS>", RowAlias), "<ALIAS>", HeaderAlias)
            If lRenamed <> "" Then lWhere = If(lWhere = "", "", "(" & lWhere & ") AND ") & lRenamed
            Dim lFilter As String = CStr(ParamsValue(pParams, "Filter") & "")
            If lFilter <> "" AndAlso pInfo.FilterRenamed.IndexOf(lFilter, StringComparison.OrdinalIgnoreCase) < 0 Then
                lWhere = If(lWhere = "", "", "(" & lWhere & ") AND ") & RowAlias & ".ID IN (SELECT ID FROM " & pInfo.RowTable & " WHERE " & lFilter & ")"
            End If
            Dim lFrom As String = " FROM " & pInfo.RowTable & " " & RowAlias & " INNER JOIN " & pInfo.HeaderTable & " " & HeaderAlias &
                " ON " & HeaderAlias & ".ID=" & RowAlias & "." & pInfo.RowIDField & If(lWhere = "", "", " WHERE " & lWhere)

            Dim lSums As List(Of ISAFParams) = ParamsObject(pParams, "SumFields")
            If lSums.Count > 0 Then
                Dim lSelect As String = String.Join(", ", lSums.ConvertAll(Function(s) "SUM(" & RowAlias & "." & CStr(ParamsValue(s, "Name")) & ")"))
                ParamsValue(pParams, "SQL") = "SELECT " & lSelect & lFrom
                If CBool(ParamsValue(pParams, "SQLOnly") = True) Then Return True
                Dim lRS As ISAFObject = pConnect.Parent.InitObject("SELECT " & lSelect & lFrom)
                For i As Integer = 0 To lSums.Count - 1
                    Dim lValue As Object = lRS.Field(lRS.Fields(i).Name)
                    ParamsValue(lSums(i), "Value") = If(lValue Is Nothing OrElse IsDBNull(lValue), 0D, CDec(lValue))
                Next
                Return True
            End If

            If pInfo.OutputDelete <> "" Then pConnect.ExecuteSQL("DELETE FROM " & pInfo.OutputTable & " WHERE " & pInfo.OutputDelete)
            Dim lHeaderColumns As List(Of String) = Columns(pConnect, pInfo.HeaderTable)
            Dim lInto As New List(Of String) From {"IDSAFUser", pInfo.QueryIDField}
            Dim lValues As New List(Of String) From {CStr(pConnect.UserID), CStr(CLng(lQueryID))}
            If TypeOf pInfo.ConstFields Is Object(,) Then
                Dim lConst As Object(,) = CType(pInfo.ConstFields, Object(,))
                For i As Integer = 0 To lConst.GetUpperBound(0)
                    lInto.Add(CStr(lConst(i, 0))) : lValues.Add("N'" & Replace(CStr(lConst(i, 1)), "'", "''") & "'")
                Next
            End If
            For Each lColumn As String In Columns(pConnect, pInfo.OutputTable)
                If lInto.Exists(Function(c) String.Equals(c, lColumn, StringComparison.OrdinalIgnoreCase)) OrElse lColumn.Equals("ID", StringComparison.OrdinalIgnoreCase) Then Continue For
                Dim lName As String = lColumn
                If lName.Equals("ID" & pInfo.RowIDField.Substring(2), StringComparison.OrdinalIgnoreCase) OrElse lName.Equals(pInfo.RowIDField, StringComparison.OrdinalIgnoreCase) Then
                    lInto.Add(lColumn) : lValues.Add(RowAlias & "." & pInfo.RowIDField)
                ElseIf lRowColumns.Exists(Function(c) String.Equals(c, lName, StringComparison.OrdinalIgnoreCase)) Then
                    lInto.Add(lColumn) : lValues.Add(RowAlias & "." & lColumn)
                ElseIf lHeaderColumns.Exists(Function(c) String.Equals(c, lName, StringComparison.OrdinalIgnoreCase)) AndAlso lName <> "SYS_FLAGS" Then
                    lInto.Add(lColumn) : lValues.Add(HeaderAlias & "." & lColumn)
                End If
            Next
            ParamsValue(pParams, "SQL") = "SELECT " & String.Join(", ", lValues) & lFrom
            If CBool(ParamsValue(pParams, "SQLOnly") = True) Then Return True
            pConnect.ExecuteSQL("INSERT INTO " & pInfo.OutputTable & " (" & String.Join(", ", lInto) & ") SELECT " & String.Join(", ", lValues) & lFrom)
            Return True
        End Function

        ''' <summary>
        ''' The codes of the records whose IDs a condition's argument lists, for an ID field that a
        ''' link of the row object reads; other arguments come back as they are.
        ''' </summary>
        Public Function QueryIDToCode(ByVal pField As String, ByVal pCondition As String, ByVal pArgument As String, ByVal pRowObject As ISAFObject, ByVal pQueryTable As String) As String
            If pRowObject Is Nothing OrElse Trim(pArgument) = "" Then Return pArgument
            For i As Integer = 0 To pRowObject.Fields.Count - 1
                Dim lField As ISAFField = pRowObject.Fields(i)
                If lField.LinkObject <> "" AndAlso String.Equals(CStr(lField.LinkProperty.Value), pField, StringComparison.OrdinalIgnoreCase) Then
                    Dim lIDs As String = System.Text.RegularExpressions.Regex.Replace(pArgument, "[^0-9,]", "")
                    If lIDs.Trim(","c) = "" Then Return pArgument
                    Dim lCodes As New List(Of String)
                    Dim lRS As ISAFObject = pRowObject.SAFConnect.Parent.InitObject("SELECT Code FROM " & lField.LinkObject & " WHERE ID IN (" & lIDs.Trim(","c) & ") ORDER BY Code")
                    Do While Not lRS.EOF
                        lCodes.Add(CStr(lRS.Field("Code")))
                        lRS.NextRec()
                    Loop
                    Return String.Join(",", lCodes)
                End If
            Next
            Return pArgument
        End Function
    End Module
End Namespace
