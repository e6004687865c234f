' Stand-in for the maker's shared function library (Mellaria.SAF.ServFunctions): the members
' the wages module calls, each doing for real what its callers need, through the host's
' interfaces only.
Imports System.Globalization
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib

Namespace Mellaria.SAF.ServFunctions
    Public Module SAFConstants
        Public Const afPrev As SAFFindDirectionEnum = 0
        Public Const FindDirectionEnum_First As SAFFindDirectionEnum = 0
    End Module

    Public Module SAFServFunctions
        Private ReadOnly Inv As CultureInfo = CultureInfo.InvariantCulture

        ' The node a path names: "" stands for the node itself, numbers for numbered children.
        Private Function Node(ByVal pParams As ISAFParams, ByVal pPath() As Object, ByVal pCreate As Boolean) As ISAFParams
            If pPath IsNot Nothing AndAlso pPath.Length = 1 AndAlso TypeOf pPath(0) Is String() Then pPath = CType(pPath(0), Object())
            Dim lNode As ISAFParams = pParams
            For Each lPart As Object In If(pPath, New Object() {})
                Dim lName As String = CStr(lPart)
                If lName = "" Then Continue For
                If lNode.Exists(lName) Then
                    lNode = lNode.Item(lName)
                ElseIf pCreate Then
                    lNode = lNode.Add(lName)
                Else
                    Return Nothing
                End If
            Next
            Return lNode
        End Function

        ''' <summary>A value of the params tree; a node with no value of its own gives its first child's.</summary>
        Public Property ParamsValue(ByVal pParams As ISAFParams, ByVal ParamArray pPath() As Object) As Object
            Get
                If pParams Is Nothing Then Return Nothing
                Dim lNode As ISAFParams = Node(pParams, pPath, False)
                If lNode Is Nothing Then Return Nothing
                If lNode.Value Is Nothing AndAlso lNode.Names.Length > 0 Then Return lNode.Item(lNode.Names(0)).Value
                Return lNode.Value
            End Get
            Set(ByVal value As Object)
                Node(pParams, pPath, True).Value = value
            End Set
        End Property

        Public Function ParamsCount(ByVal pParams As ISAFParams, ByVal pName As String) As Integer
            Dim lNode As ISAFParams = Node(pParams, New Object() {pName}, False)
            If lNode Is Nothing Then Return 0
            If lNode.Names.Length > 0 Then Return lNode.Names.Length
            Return If(lNode.Value Is Nothing, 0, 1)
        End Function

        ''' <summary>The child nodes of a node, or the node itself when it holds a single value.</summary>
        Public Function ParamsObject(ByVal pParams As ISAFParams, ByVal pName As String) As List(Of ISAFParams)
            Dim lList As New List(Of ISAFParams)
            Dim lNode As ISAFParams = Node(pParams, New Object() {pName}, False)
            If lNode Is Nothing Then Return lList
            For Each lName As String In lNode.Names
                lList.Add(lNode.Item(lName))
            Next
            If lList.Count = 0 AndAlso lNode.Value IsNot Nothing Then lList.Add(lNode)
            Return lList
        End Function

        ''' <summary>One parameter of a stored procedure call: SPParams/index with its type, direction, value and size.</summary>
        Public Sub AddSPParams(ByVal pParams As ISAFParams, ByVal pIndex As Integer, ByVal pType As Integer, ByVal pDirection As Integer, ByVal pValue As Object, ByVal pSize As Integer)
            ParamsValue(pParams, "SPParams", CStr(pIndex), "Type") = pType
            ParamsValue(pParams, "SPParams", CStr(pIndex), "Direction") = pDirection
            ParamsValue(pParams, "SPParams", CStr(pIndex), "Size") = pSize
            ParamsValue(pParams, "SPParams", CStr(pIndex), "Value") = pValue
        End Sub

        ''' <summary>A date as the database stores it, 'yyyy-MM-dd HH:mm:ss', quoted; the time is kept only when asked for.</summary>
        Public Function SQLDate(ByVal pDate As Object, Optional ByVal pWithTime As Boolean = False, Optional ByVal pQuoted As Boolean = True) As String
            Dim lDate As Date
            If pDate Is Nothing OrElse IsDBNull(pDate) Then
                lDate = Date.FromOADate(0)
            ElseIf TypeOf pDate Is Date Then
                lDate = CDate(pDate)
            ElseIf IsNumeric(pDate) Then
                lDate = Date.FromOADate(CDbl(pDate))
            Else
                lDate = CDate(pDate)
            End If
            If Not pWithTime Then lDate = lDate.Date
            Return "'" & lDate.ToString("yyyy-MM-dd HH:mm:ss", Inv) & "'"
        End Function

        ''' <summary>A number as an SQL literal, with a point for decimals.</summary>
        Public Function SQLDouble(ByVal pValue As Object) As String
            If pValue Is Nothing OrElse IsDBNull(pValue) OrElse CStr(pValue) = "" Then Return "0"
            Return CDec(pValue).ToString(Inv)
        End Function

        Public Function Round(ByVal pValue As Object, Optional ByVal pDigits As Integer = 0) As Decimal
            If pValue Is Nothing OrElse IsDBNull(pValue) Then Return 0
            Return Math.Round(CDec(pValue), pDigits, MidpointRounding.AwayFromZero)
        End Function

        ''' <summary>Rounding of the declaration forms: to cents when the currency was changed, else to the given digits.</summary>
        Public Function TSDRound(ByVal pCurrencyChanged As Boolean, ByVal pValue As Object, Optional ByVal pDigits As Integer = 0) As Decimal
            Return Round(pValue, If(pCurrencyChanged, 2, pDigits))
        End Function

        Public Function Max(ByVal pValue1 As Object, ByVal pValue2 As Object) As Object
            Return If(pValue1 >= pValue2, pValue1, pValue2)
        End Function

        Public Function Min(ByVal pValue1 As Object, ByVal pValue2 As Object) As Object
            Return If(pValue1 <= pValue2, pValue1, pValue2)
        End Function

        ' The table an object reads, taken from its query.
        Private Function TableOf(ByVal pObject As ISAFObject) As String
            Dim lMatch = System.Text.RegularExpressions.Regex.Match(pObject.Query, "\bFROM\s+(?:dbo\.)?(\w+)", System.Text.RegularExpressions.RegexOptions.IgnoreCase)
            Return If(lMatch.Success, lMatch.Groups(1).Value, pObject.SAFType)
        End Function

        Private Function ScalarOf(ByVal pConnect As ISAFConnect, ByVal pSQL As String, ByVal ParamArray pValues() As Object) As Object
            Dim lRS As ISAFObject = pConnect.Parent.InitObject(pSQL, "", "", "", 0, pValues)
            If lRS.EOF Then Return Nothing
            Return lRS.Field(lRS.Fields(0).Name)
        End Function

        ''' <summary>A new register code: the record's Code when it is free, else the next free number.</summary>
        Public Function GetDXCode(ByVal pObject As ISAFObject, Optional ByVal pPrefix As String = "") As String
            Dim lTable As String = TableOf(pObject)
            Dim lID As Object = pObject.Field("ID")
            Dim lCode As String = pPrefix & CStr(If(IsDBNull(pObject.Field("Code")), "", pObject.Field("Code")))
            Dim lNo As Integer = 0
            Do
                If lCode <> "" AndAlso CInt(ScalarOf(pObject.SAFConnect, "SELECT COUNT(*) FROM " & lTable & " WHERE DXCode=@p0 AND ID IS NOT @p1", lCode, lID)) = 0 Then Return lCode
                lNo += 1
                lCode = pPrefix & lTable & lNo
            Loop
        End Function

        ''' <summary>The error text for a unique field whose value another record already holds, or "".</summary>
        Public Function CheckUniqueFields(ByVal pObject As ISAFObject) As String
            Dim lTable As String = TableOf(pObject)
            Dim lID As Object = pObject.Field("ID")
            For Each lName As String In New String() {"Code", "DXCode"}
                If Not pObject.Fields.Exists(lName) Then Continue For
                Dim lValue As Object = pObject.Field(lName)
                If lValue Is Nothing OrElse IsDBNull(lValue) OrElse CStr(lValue) = "" Then Continue For
                If CInt(ScalarOf(pObject.SAFConnect, "SELECT COUNT(*) FROM " & lTable & " WHERE " & lName & "=@p0 AND ID IS NOT @p1", lValue, lID)) > 0 Then
                    Return pObject.SAFConnect.Parent.Translate(lName) & " " & pObject.SAFConnect.Parent.Translate("Err_NotUnique")
                End If
            Next
            Return ""
        End Function

        ''' <summary>Empties the link ID fields (ID...) that hold 0, so that no record points at a missing row.</summary>
        Public Sub CheckIDFields(ByVal pObject As ISAFObject)
            If pObject.EOF Then Exit Sub
            For i As Integer = 0 To pObject.Fields.Count - 1
                Dim lName As String = pObject.Fields(i).Name
                If lName.Length > 2 AndAlso lName.StartsWith("ID", StringComparison.OrdinalIgnoreCase) AndAlso String.IsNullOrEmpty(pObject.Fields(i).LinkObject) Then
                    Dim lValue As Object = pObject.Field(lName)
                    If lValue IsNot Nothing AndAlso Not IsDBNull(lValue) AndAlso IsNumeric(lValue) AndAlso CDbl(lValue) = 0 Then pObject.Field(lName) = DBNull.Value
                End If
            Next
        End Sub

        Public Function ExistsTable(ByVal pConnect As ISAFConnect, ByVal pTable As String) As Boolean
            Return CInt(ScalarOf(pConnect, "SELECT COUNT(*) FROM sqlite_master WHERE type IN ('table','view') AND name=@p0 COLLATE NOCASE", pTable)) > 0
        End Function

        ''' <summary>The IDs of a table that the current user may see, as a list for IN (...); "" when unrestricted.</summary>
        Public Function GetTableFilter(ByVal pConnect As ISAFConnect, ByVal pTable As String, Optional ByVal pAsList As Boolean = True, Optional ByVal pAlias As String = "", Optional ByVal pAllowEmpty As Boolean = False, Optional ByRef pIncludeEmpty As Boolean = False) As String
            Dim lFilter As Object = pConnect.GetUserOption(pConnect.UserID, "TableFilter", pTable, "")
            Return System.Text.RegularExpressions.Regex.Replace(CStr(If(lFilter, "")), "[^0-9,]", "")
        End Function

        ''' <summary>The employee of the current user.</summary>
        Public Function GetEmployeeID(ByVal pConnect As ISAFConnect) As Object
            Dim lID As Object = ScalarOf(pConnect, "SELECT IDEREmployee FROM SAFUser WHERE ID=@p0", pConnect.UserID)
            Return If(lID Is Nothing, DBNull.Value, lID)
        End Function

        ''' <summary>A record may hold one category of each category group: False when it holds another of the same group.</summary>
        Public Function CheckCategory(ByVal pConnect As ISAFConnect, ByVal pType As String, ByVal pID As Integer, ByVal pCatID As Integer) As Boolean
            Return CInt(ScalarOf(pConnect, "SELECT COUNT(*) FROM " & pType & "CatRel R INNER JOIN " & pType & "Cat C ON C.ID=R.ID" & pType & "Cat" &
                " WHERE R.ID" & pType & "=@p0 AND R.ID" & pType & "Cat<>@p1 AND C.Category=(SELECT Category FROM " & pType & "Cat WHERE ID=@p1) AND C.Category<>''", pID, pCatID)) = 0
        End Function

        ''' <summary>The rate of a currency on a date (the latest before it), 0 when none is known.</summary>
        Public Function CurRate(ByVal pConnect As ISAFConnect, ByVal pCurrencyID As Integer, ByVal pDate As Object) As Decimal
            Dim lRate As Object = ScalarOf(pConnect, "SELECT Rate FROM GRCurrencyRate WHERE IDGRCurrency=@p0 AND RateDate<=@p1 ORDER BY RateDate DESC", pCurrencyID, CDate(If(pDate, Date.FromOADate(0))).Date)
            Return If(lRate Is Nothing OrElse IsDBNull(lRate), 0D, CDec(lRate))
        End Function

        ' The amount columns X of a table that have an XREF twin.
        Private Function AmountColumns(ByVal pConnect As ISAFConnect, ByVal pTable As String) As List(Of String)
            Dim lColumns As New List(Of String)
            Dim lRS As ISAFObject = pConnect.Parent.InitObject("SELECT name FROM pragma_table_info(@p0)", "", "", "", 0, New Object() {pTable})
            Do While Not lRS.EOF
                lColumns.Add(CStr(lRS.Field("name")).ToUpperInvariant())
                lRS.NextRec()
            Loop
            Return lColumns.FindAll(Function(c) lColumns.Contains(c & "REF"))
        End Function

        ''' <summary>Fills the reference-currency columns XREF from XBASE (or X where there is none) at the reference currency's rate.</summary>
        Public Function CalculateRefFields(ByVal pConnect As ISAFConnect, ByVal pType As String, ByVal pFilter As String) As Boolean
            Dim lColumns As List(Of String) = AmountColumns(pConnect, pType)
            If lColumns.Count = 0 Then Return True
            Dim lRate As Decimal = CurRate(pConnect, CInt(pConnect.GetOption(0, "GRCurrency", "RefCurrency", 0)), Now)
            If lRate = 0 Then lRate = 1
            Dim lSources As List(Of String) = lColumns.ConvertAll(Function(c) If(lColumns.Contains(c & "BASE") OrElse CInt(ScalarOf(pConnect, "SELECT COUNT(*) FROM pragma_table_info(@p0) WHERE name=@p1 COLLATE NOCASE", pType, c & "BASE")) > 0, c & "BASE", c))
            pConnect.ExecuteSQL("UPDATE " & pType & " SET " & String.Join(", ", lColumns.Select(Function(c, i) c & "REF=round(IFNULL(" & lSources(i) & ",0)/@p0,2)")) & If(pFilter = "", "", " WHERE " & pFilter), , New Object() {lRate})
            Return True
        End Function

        ''' <summary>
        ''' Shows the rows' amounts X in the reference currency when params RptCurMode (or
        ''' CurrencyMode) starts with R, by swapping them with XREF; in the base currency nothing changes.
        ''' </summary>
        Public Function SwitchCurFields(ByVal pConnect As ISAFConnect, ByVal pType As String, ByVal pParams As ISAFParams, ByVal pFilter As String) As Boolean
            Dim lMode As String = CStr(If(ParamsValue(pParams, "RptCurMode"), ParamsValue(pParams, "CurrencyMode")) & "")
            If Not lMode.StartsWith("R", StringComparison.OrdinalIgnoreCase) Then Return True
            Dim lColumns As List(Of String) = AmountColumns(pConnect, pType)
            If lColumns.Count = 0 Then Return True
            pConnect.ExecuteSQL("UPDATE " & pType & " SET " & String.Join(", ", lColumns.ConvertAll(Function(c) c & "=" & c & "REF, " & c & "REF=" & c)) & If(pFilter = "", "", " WHERE " & pFilter))
            Return True
        End Function

        ''' <summary>Moves the current row of params OB one place up or down in SortNo order, swapping SortNo with its neighbour.</summary>
        Public Function MoveRecord(ByVal pParams As ISAFParams) As Boolean
            Dim lObject As ISAFObject = ParamsValue(pParams, "OB")
            If lObject Is Nothing OrElse lObject.EOF Then Return False
            Dim lDirection As Object = ParamsValue(pParams, "Direction")
            Dim lUp As Boolean = CStr(lDirection).StartsWith("U", StringComparison.OrdinalIgnoreCase) OrElse
                (IsNumeric(lDirection) AndAlso CInt(lDirection) = ISAFObjectAttributeEnum.SAFObjectMoveLeft)
            ' The rows in (SortNo, ID) order; the row changes places with its neighbour, and all are
            ' numbered 1, 2, ... in their new order.
            Dim lID As Long = CLng(lObject.Field("ID"))
            Dim lRows As New List(Of Tuple(Of Integer, Long))
            lObject.FirstRec()
            Do While Not lObject.EOF
                lRows.Add(Tuple.Create(CInt(lObject.Field("SortNo")), CLng(lObject.Field("ID"))))
                lObject.NextRec()
            Loop
            lRows.Sort()
            Dim i As Integer = lRows.FindIndex(Function(r) r.Item2 = lID)
            Dim j As Integer = If(lUp, i - 1, i + 1)
            If j < 0 OrElse j >= lRows.Count Then
                lObject.Find("ID=" & lID)
                Return False
            End If
            Dim lRow As Tuple(Of Integer, Long) = lRows(i)
            lRows(i) = lRows(j) : lRows(j) = lRow
            For k As Integer = 0 To lRows.Count - 1
                If lRows(k).Item1 = k + 1 Then Continue For
                lObject.Find("ID=" & lRows(k).Item2)
                lObject.Field("SortNo") = k + 1
                If Not lObject.Update() Then Return False
            Next
            lObject.Find("ID=" & lID)
            Return True
        End Function

        ''' <summary>Merges record pFromID into params TargetID: every ID(type) column pointing at it is repointed, then it is deleted.</summary>
        Public Function AggrRec(ByVal pObject As ISAFObject, ByVal pFromID As Integer, ByVal pParams As ISAFParams) As Boolean
            Dim lTargetID As Integer = CInt(ParamsValue(pParams, "TargetID"))
            If lTargetID = 0 OrElse lTargetID = pFromID Then Return False
            Dim lConnect As ISAFConnect = pObject.SAFConnect
            Dim lType As String = pObject.SAFType
            ' The columns that link to the kind: ID<Kind>, ID<Kind>2, ... in any table, and those a
            ' kind's link fields read the kind's ID from.
            Dim lTables As ISAFObject = lConnect.Parent.InitObject("SELECT m.name AS T, c.name AS C FROM sqlite_master m, pragma_table_info(m.name) c WHERE m.type='table' ORDER BY 1")
            Dim lTable As String = "", lLinks As New List(Of String)
            Do While Not lTables.EOF
                If CStr(lTables.Field("T")) <> lTable Then
                    lTable = CStr(lTables.Field("T")) : lLinks.Clear()
                    Dim lFields As ISAFFields = lConnect.Parent.NewObject(lTable).Fields
                    For i As Integer = 0 To lFields.Count - 1
                        If String.Equals(lFields(i).LinkObject, lType, StringComparison.OrdinalIgnoreCase) AndAlso String.Equals(lFields(i).LinkProperty.Name, "ID", StringComparison.OrdinalIgnoreCase) Then lLinks.Add(CStr(lFields(i).LinkProperty.Value).ToUpperInvariant())
                    Next
                End If
                Dim lColumn As String = CStr(lTables.Field("C"))
                If Text.RegularExpressions.Regex.IsMatch(lColumn, "^ID" & lType & "\d*$", Text.RegularExpressions.RegexOptions.IgnoreCase) OrElse lLinks.Contains(lColumn.ToUpperInvariant()) Then
                    lConnect.ExecuteSQL("UPDATE " & lTable & " SET [" & lColumn & "]=@p0 WHERE [" & lColumn & "]=@p1", , New Object() {lTargetID, pFromID})
                End If
                lTables.NextRec()
            Loop
            lConnect.ExecuteSQL("DELETE FROM " & TableOf(pObject) & " WHERE ID=@p0", , New Object() {pFromID})
            Return True
        End Function
        ''' <summary>True when the SELECT runs, as a check that its table and columns exist.</summary>
        Public Function RunQuery(ByVal pConnect As ISAFConnect, ByVal pSQL As String) As Boolean
            Try
                pConnect.Parent.InitObject(pSQL)
                Return True
            Catch
                Return False
            End Try
        End Function

        Public Function SQLDelete(ByVal pConnect As ISAFConnect, ByVal pSQL As String, Optional ByVal pOptions As SQLExecuteEnum = 0) As Object
            Return pConnect.ExecuteSQL(pSQL, pOptions)
        End Function

        ''' <summary>True for a number written with a point or a comma.</summary>
        Public Function SAFNumeric(ByVal pValue As Object) As Boolean
            If pValue Is Nothing OrElse IsDBNull(pValue) Then Return False
            Dim lNumber As Double
            Return Double.TryParse(CStr(pValue).Replace(","c, "."c), NumberStyles.Float, Inv, lNumber)
        End Function

        Public Function SAFDbl(ByVal pValue As Object) As Double
            If Not SAFNumeric(pValue) Then Return 0
            Return Double.Parse(CStr(pValue).Replace(","c, "."c), NumberStyles.Float, Inv)
        End Function
    End Module
End Namespace
