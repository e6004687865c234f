' Part of the SAF server stand-in: the generic data object that the server hands every business
' object (GetISAFObjectImpl), and that reads a SELECT's rows. It keeps the rows of its query in
' memory, edits one record at a time and writes it back to its table.
Imports System.Globalization
Imports System.Text.RegularExpressions
Imports Microsoft.Data.Sqlite
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib

Namespace Mellaria.SAF.Server

    Public Class SAFData
        Implements ISAFObject

        ' The attribute values the stand-in acts on.
        Public Const AttrIsNew As Integer = 17
        Public Const AttrValid As Integer = 22
        Public Const AttrError As Integer = 37
        Public Const AttrDocClass As Integer = 60
        ' The field marks and data types it acts on.
        Private Const MarkMandatory As Integer = 1, MarkKey As Integer = 2, MarkDontSave As Integer = 6
        Private Const TypeInteger As Integer = 3, TypeLong As Integer = 4, TypeMoney As Integer = 5, TypeDate As Integer = 8
        Private Const TypeString As Integer = 10, TypeBoolean As Integer = 11, TypeMemo As Integer = 12, TypeDouble As Integer = 20

        Private ReadOnly mConnect As SAFConnect
        Private ReadOnly mFields As New SAFFields
        Private ReadOnly mAttributes As New Dictionary(Of Integer, Object)
        Private mKind As String
        Private mQuery As String = ""
        Private mFilter As String = ""
        Private mOrder As String = ""
        Private mReadOnly As Boolean
        Private mRows As New List(Of Dictionary(Of String, Object))
        Private mColumns As New List(Of String)
        Private mPos As Integer
        Private mBuffer As Dictionary(Of String, Object)
        Private mIsNew As Boolean
        Private ReadOnly mChanged As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        Private mValid As Boolean = True
        Private mErrorDescription As String = ""
        Private mParent As ISAFObject
        Private ReadOnly mLinkProperty As New SAFProperty

        Public Sub New(ByVal pConnect As SAFConnect, ByVal pKind As String)
            mConnect = pConnect
            mKind = pKind
        End Sub

        Private Shared Function NewRow() As Dictionary(Of String, Object)
            Return New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
        End Function

#Region "Values"
        ''' <summary>A .NET value as SQLite stores it: dates as yyyy-MM-dd HH:mm:ss text, booleans as 1/0, decimals as reals.</summary>
        Public Shared Function ToDb(ByVal pValue As Object) As Object
            If pValue Is Nothing OrElse IsDBNull(pValue) Then Return DBNull.Value
            If TypeOf pValue Is Date Then Return DateText(CDate(pValue))
            If TypeOf pValue Is Boolean Then Return If(CBool(pValue), 1, 0)
            If TypeOf pValue Is Decimal Then Return CDbl(pValue)
            If TypeOf pValue Is ISAFObject Then Return DBNull.Value
            Return pValue
        End Function

        ' A stored value handed back by the column's declared type: Date, Decimal, Integer or Boolean.
        Private Shared Function FromDb(ByVal pValue As Object, ByVal pDeclared As String) As Object
            If pValue Is Nothing OrElse IsDBNull(pValue) Then Return DBNull.Value
            Dim lType As String = pDeclared.ToUpperInvariant()
            If lType.Contains("DATE") OrElse lType.Contains("TIME") Then
                If TypeOf pValue Is String Then
                    Dim lDate As Date
                    If Date.TryParse(CStr(pValue), CultureInfo.InvariantCulture, DateTimeStyles.None, lDate) Then Return lDate
                    Return pValue
                End If
                Return ToDate(pValue)
            End If
            If lType.Contains("BIT") OrElse lType.Contains("BOOL") Then Return Convert.ToInt64(pValue, CultureInfo.InvariantCulture) <> 0
            If TypeOf pValue Is Long Then
                If lType.Contains("MONEY") OrElse lType.Contains("DEC") OrElse lType.Contains("NUM") OrElse lType.Contains("FLOAT") OrElse lType.Contains("REAL") Then Return CDec(pValue)
                Dim lLong As Long = CLng(pValue)
                If lLong >= Integer.MinValue AndAlso lLong <= Integer.MaxValue Then Return CInt(lLong)
                Return lLong
            End If
            If TypeOf pValue Is Double Then
                If Not lType.Contains("MONEY") AndAlso (lType.Contains("FLOAT") OrElse lType.Contains("REAL") OrElse lType.Contains("DOUB")) Then Return pValue
                Return CDec(pValue)
            End If
            If lType = "" AndAlso TypeOf pValue Is String AndAlso Regex.IsMatch(CStr(pValue), "^\d{4}-\d\d-\d\d \d\d:\d\d:\d\d$") Then Return Date.Parse(CStr(pValue), CultureInfo.InvariantCulture)
            Return pValue
        End Function

        Private Shared Function Category(ByVal pField As SAFField) As Integer
            Select Case CInt(pField.FType)
                Case TypeInteger, TypeLong : Return TypeLong
                Case TypeMoney, TypeDate, TypeString, TypeBoolean, TypeMemo, TypeDouble : Return CInt(pField.FType)
                Case Else : Return TypeString
            End Select
        End Function

        Private Shared Function ColumnType(ByVal pField As SAFField) As String
            Select Case Category(pField)
                Case TypeLong : Return "INTEGER"
                Case TypeMoney : Return "MONEY REAL"
                Case TypeDouble : Return "FLOAT"
                Case TypeDate : Return "DATETIME"
                Case TypeBoolean : Return "BIT"
                Case TypeMemo : Return "TEXT COLLATE NOCASE"
                Case Else : Return "NVARCHAR(" & If(pField.Size > 0, pField.Size, 255) & ") COLLATE NOCASE"
            End Select
        End Function

        ' A column as the table declares it: its type, and the empty value as its default (a link
        ' ID and a currency twin XBASE / XREF, which takes X's value, have none).
        Private Function ColumnDefinition(ByVal pField As SAFField) As String
            Dim lName As String = pField.Name.ToUpperInvariant()
            Dim lTwin As Boolean = (lName.EndsWith("BASE") AndAlso mFields.Exists(lName.Substring(0, lName.Length - 4))) OrElse (lName.EndsWith("REF") AndAlso mFields.Exists(lName.Substring(0, lName.Length - 3)))
            If IsLinkID(pField) OrElse lTwin Then Return ColumnType(pField)
            Dim lEmpty As Object = EmptyValue(pField)
            Return ColumnType(pField) & " DEFAULT " & If(TypeOf lEmpty Is String, "''", If(TypeOf lEmpty Is Date, "'" & DateText(CDate(lEmpty)) & "'", CStr(ToDb(lEmpty))))
        End Function

        ' A link ID (IDxxx): it stays Null in the table until it is set.
        Private Shared Function IsLinkID(ByVal pField As SAFField) As Boolean
            Return pField.Name.Length > 2 AndAlso pField.Name.StartsWith("ID", StringComparison.OrdinalIgnoreCase)
        End Function

        ' What an empty field reads as: 0, "", False or the empty date 1899-12-30 (a link ID, 0).
        Private Shared Function EmptyValue(ByVal pField As SAFField) As Object
            Select Case Category(pField)
                Case TypeLong : Return 0
                Case TypeMoney, TypeDouble : Return 0D
                Case TypeDate : Return Date.FromOADate(0)
                Case TypeBoolean : Return False
                Case Else : Return ""
            End Select
        End Function

        ' A value set on a field, converted to the field's type; a text that does not convert is
        ' kept as it is, as the database keeps it.
        Private Shared Function Typed(ByVal pField As SAFField, ByVal pValue As Object) As Object
            If pValue Is Nothing OrElse IsDBNull(pValue) Then Return DBNull.Value
            If pField Is Nothing Then Return pValue
            Dim lText As String = If(TypeOf pValue Is String, CStr(pValue), Nothing)
            Select Case Category(pField)
                Case TypeDate
                    If lText = "" AndAlso lText IsNot Nothing Then Return Date.FromOADate(0)
                    If TypeOf pValue Is Date Then Return pValue
                    Dim lDate As Date
                    If lText IsNot Nothing AndAlso Not Date.TryParse(lText, CultureInfo.InvariantCulture, DateTimeStyles.None, lDate) Then Return pValue
                    Return ToDate(pValue)
                Case TypeBoolean
                    If lText IsNot Nothing AndAlso Not IsNumeric(lText) AndAlso Not Boolean.TryParse(lText, Nothing) Then Return pValue
                    Return CBool(pValue)
                Case TypeMoney, TypeDouble, TypeLong
                    If lText = "" AndAlso lText IsNot Nothing Then Return If(Category(pField) = TypeLong, CObj(DBNull.Value), CObj(0D))
                    Dim lNumber As Decimal
                    If lText IsNot Nothing Then
                        If Not Decimal.TryParse(lText, NumberStyles.Float, CultureInfo.InvariantCulture, lNumber) Then Return pValue
                    Else
                        lNumber = CDec(pValue)
                    End If
                    Return If(Category(pField) = TypeLong AndAlso lNumber = Math.Truncate(lNumber), CObj(CLng(lNumber)), CObj(lNumber))
                Case Else : Return CStr(pValue)
            End Select
        End Function
#End Region

#Region "Table"
        ' The table the query reads: FROM's first name.
        Private Function QueryTable() As String
            Dim m As Match = Regex.Match(mQuery, "\bFROM\s+(?:dbo\.)?(\w+)", RegexOptions.IgnoreCase)
            Return If(m.Success, m.Groups(1).Value, mKind)
        End Function

        ' A document kind: the table and DocName of its document class query.
        Private Function DocClass(ByRef pName As String) As String
            Dim lSQL As String = CStr(If(GetAttribute(AttrDocClass), ""))
            If lSQL = "" Then
                Using lCommand As SqliteCommand = mConnect.Command("SELECT sql FROM sqlite_master WHERE type='view' AND name=@p0 COLLATE NOCASE", New Object() {QueryTable()})
                    lSQL = CStr(If(lCommand.ExecuteScalar(), ""))
                End Using
            End If
            Dim m As Match = Regex.Match(lSQL, "FROM\s+(\w+)\s+WHERE\s+DocName\s*=\s*'(\w+)'", RegexOptions.IgnoreCase)
            If Not m.Success Then Return ""
            pName = m.Groups(2).Value
            Return m.Groups(1).Value
        End Function

        ' The table records are written to.
        Private Function SaveTable(ByRef pDocName As String) As String
            Dim lTable As String = DocClass(pDocName)
            Return If(lTable = "", QueryTable(), lTable)
        End Function

        Private Function TableColumns(ByVal pTable As String) As List(Of String)
            Dim lColumns As New List(Of String)
            Using lCommand As SqliteCommand = mConnect.Command("SELECT name FROM pragma_table_info(@p0)", New Object() {pTable})
                Using lReader As SqliteDataReader = lCommand.ExecuteReader()
                    Do While lReader.Read()
                        lColumns.Add(lReader.GetString(0))
                    Loop
                End Using
            End Using
            Return lColumns
        End Function

        ' The columns a field list gives a table: every value field but the don't-save ones; a
        ' document table keeps them all.
        Private Function Stored(ByVal pDocument As Boolean) As List(Of SAFField)
            Return mFields.List.FindAll(Function(f) Not f.IsLink AndAlso (pDocument OrElse Not f.Has(MarkDontSave)))
        End Function

        ''' <summary>Creates the table from the fields, or adds the columns it lacks; a document kind's query table becomes its view.</summary>
        Private Function UpdateTableStruc() As Boolean
            Dim lDocName As String = ""
            Dim lTable As String = SaveTable(lDocName)
            Dim lFields As List(Of SAFField) = Stored(lDocName <> "")
            Dim lExisting As List(Of String) = TableColumns(lTable)
            If lExisting.Count = 0 Then
                Dim lKey As SAFField = If(lFields.Find(Function(f) f.Has(MarkKey)), lFields.Find(Function(f) f.Name.Equals("ID", StringComparison.OrdinalIgnoreCase)))
                Dim lColumns As New List(Of String)
                For Each lField As SAFField In lFields
                    lColumns.Add("[" & lField.Name & "] " & If(lField Is lKey, "INTEGER PRIMARY KEY AUTOINCREMENT", ColumnDefinition(lField)))
                Next
                If lDocName <> "" AndAlso Not lFields.Exists(Function(f) f.Name.Equals("DocName", StringComparison.OrdinalIgnoreCase)) Then lColumns.Add("DocName NVARCHAR(20) COLLATE NOCASE")
                mConnect.ExecuteSQL("CREATE TABLE " & lTable & " (" & String.Join(", ", lColumns) & ")")
            Else
                For Each lField As SAFField In lFields
                    If Not lExisting.Exists(Function(c) c.Equals(lField.Name, StringComparison.OrdinalIgnoreCase)) Then
                        mConnect.ExecuteSQL("ALTER TABLE " & lTable & " ADD COLUMN [" & lField.Name & "] " & ColumnDefinition(lField))
                    End If
                Next
            End If
            ' A row written with an amount X but no XBASE / XREF takes X for them, as a record saved
            ' through the object does.
            For Each lField As SAFField In lFields
                Dim lName As String = lField.Name
                If lFields.Exists(Function(f) f.Name.Equals(lName & "BASE", StringComparison.OrdinalIgnoreCase)) AndAlso lFields.Exists(Function(f) f.Name.Equals(lName & "REF", StringComparison.OrdinalIgnoreCase)) Then
                    mConnect.ExecuteSQL("CREATE TRIGGER IF NOT EXISTS " & lTable & "_" & lName & "_twins AFTER INSERT ON " & lTable &
                        " WHEN NEW." & lName & "BASE IS NULL OR NEW." & lName & "REF IS NULL BEGIN UPDATE " & lTable & " SET " & lName & "BASE=IFNULL(NEW." & lName & "BASE, NEW." & lName & "), " &
                        lName & "REF=IFNULL(NEW." & lName & "REF, IFNULL(NEW." & lName & "BASE, NEW." & lName & ")) WHERE rowid=NEW.rowid; END")
                End If
            Next
            ' The class's unique keys (the U_... entries with Unique of its index definition) become unique indexes.
            Dim lKeys As ISAFParams = TryCast(If(mParent, Me).Attributes(ISAFObjectAttributeEnum.SAFClustered), ISAFParams)
            For Each lName As String In If(lKeys Is Nothing, New String() {}, lKeys.Names)
                If Not lKeys.Item(lName).Exists("Unique") OrElse Not CBool(ServFunctions.ParamsValue(lKeys, lName, "Unique")) Then Continue For
                Dim lKey As New List(Of String)
                Do While lKeys.Item(lName).Exists("Field_" & (lKey.Count + 1))
                    lKey.Add("[" & CStr(ServFunctions.ParamsValue(lKeys, lName, "Field_" & (lKey.Count + 1))) & "]")
                Loop
                mConnect.ExecuteSQL("CREATE UNIQUE INDEX IF NOT EXISTS " & lName & " ON " & lTable & " (" & String.Join(", ", lKey) & ")")
            Next
            If lDocName <> "" Then
                ' A document deleted from GDocument is gone from its own table too.
                mConnect.ExecuteSQL("CREATE TRIGGER IF NOT EXISTS GDocument_" & lTable & " AFTER DELETE ON GDocument BEGIN DELETE FROM " & lTable & " WHERE ID=OLD.ID; END")
                mConnect.ExecuteSQL("DROP VIEW IF EXISTS " & QueryTable())
                mConnect.ExecuteSQL("CREATE VIEW " & QueryTable() & " AS SELECT * FROM " & lTable & " WHERE DocName='" & lDocName & "'")
            End If
            Return True
        End Function
#End Region

#Region "Reading"
        ''' <summary>Reads the rows of a SELECT as a read-only recordset.</summary>
        Friend Sub Open(ByVal pSQL As String, Optional ByVal pValues As Object() = Nothing)
            mReadOnly = True
            Load(pSQL, pValues)
        End Sub

        Private Sub Load(ByVal pSQL As String, ByVal pValues As Object())
            mRows = New List(Of Dictionary(Of String, Object))
            mColumns = New List(Of String)
            Using lCommand As SqliteCommand = mConnect.Command(pSQL, pValues)
                Using lReader As SqliteDataReader = Reader(lCommand)
                    For i As Integer = 0 To lReader.FieldCount - 1
                        mColumns.Add(lReader.GetName(i))
                    Next
                    Do While lReader.Read()
                        Dim lRow As Dictionary(Of String, Object) = NewRow()
                        For i As Integer = 0 To lReader.FieldCount - 1
                            If Not lRow.ContainsKey(lReader.GetName(i)) Then lRow(lReader.GetName(i)) = FromDb(lReader.GetValue(i), lReader.GetDataTypeName(i))
                        Next
                        mRows.Add(lRow)
                    Loop
                End Using
            End Using
            ' A recordset, or a kind with no class, knows its fields by the columns: untyped ones.
            If mFields.Count = 0 Then
                For Each lColumn As String In mColumns
                    Dim lField As New SAFField
                    lField.Name = lColumn
                    mFields.Add(lField)
                Next
            End If
            mPos = 0
            mBuffer = Nothing
            mIsNew = False
        End Sub

        Private Shared Function Reader(ByVal pCommand As SqliteCommand) As SqliteDataReader
            Try
                Return pCommand.ExecuteReader()
            Catch ex As SqliteException
                Throw Global.Mellaria.SAF.Server.SAFConnect.Failure(ex, pCommand)
            End Try
        End Function

        Private Function CurrentRow() As Dictionary(Of String, Object)
            If mBuffer IsNot Nothing Then Return mBuffer
            If mPos < 0 OrElse mPos >= mRows.Count Then Return Nothing
            Return mRows(mPos)
        End Function

        ' A link field gives the linked records: LinkQuery with <?> filled from this record's
        ' LinkProperty.Value field.
        Private Function Linked(ByVal pField As SAFField) As ISAFObject
            Dim lValue As Object = GetValue(CStr(pField.LinkProperty.Value))
            Dim lFilter As String = pField.LinkQuery.Replace("<?>", If(lValue Is Nothing OrElse IsDBNull(lValue), "NULL", CStr(CLng(lValue))))
            Dim lObject As ISAFObject = mConnect.Parent.InitObject(pField.LinkObject, "", lFilter)
            Return lObject
        End Function

        Private Function GetValue(ByVal pName As String) As Object
            Dim lDot As Integer = pName.IndexOf("."c)
            If lDot > 0 AndAlso mFields.Find(pName) Is Nothing Then
                Return CType(GetValue(pName.Substring(0, lDot)), ISAFObject).Field(pName.Substring(lDot + 1))
            End If
            Dim lField As SAFField = mFields.Find(pName)
            If lField IsNot Nothing AndAlso lField.IsLink Then Return Linked(lField)
            If lField IsNot Nothing AndAlso CInt(lField.FType) = 0 Then lField = Nothing
            Dim lRow As Dictionary(Of String, Object) = CurrentRow()
            If lRow Is Nothing Then
                ' With no current record a business object's field reads empty, but a SELECT
                ' recordset's column is an error: the module checks EOF before reading one.
                If lField IsNot Nothing Then Return EmptyValue(lField)
                If mColumns.Exists(Function(c) c.Equals(pName, StringComparison.OrdinalIgnoreCase)) Then Err.Raise(-2147220889, "SAFServer", "No current record")
                Err.Raise(-2147220891, "SAFServer", "Field " & pName & " not found")
            End If
            Dim lValue As Object = Nothing
            If Not lRow.TryGetValue(pName, lValue) Then
                If lField Is Nothing AndAlso mColumns.Exists(Function(c) c.Equals(pName, StringComparison.OrdinalIgnoreCase)) Then Return Nothing
                If lField Is Nothing Then Err.Raise(-2147220891, "SAFServer", "Field " & pName & " not found")
                Return EmptyValue(lField)
            End If
            If IsDBNull(lValue) Then Return If(lField Is Nothing, Nothing, EmptyValue(lField))
            If lField IsNot Nothing Then Return Typed(lField, lValue)
            Return lValue
        End Function
#End Region

#Region "ISAFObject"
        Public Property Field(ByVal pIndex As String) As Object Implements ISAFObject.Field
            Get
                Return GetValue(pIndex)
            End Get
            Set(ByVal value As Object)
                let_Field(pIndex, value)
            End Set
        End Property

        Public Sub let_Field(ByVal pIndex As String, ByVal pValue As Object) Implements ISAFObject.let_Field
            If mReadOnly Then Err.Raise(-2147220890, "SAFServer", "The recordset is read-only")
            Dim lDot As Integer = pIndex.IndexOf("."c)
            If lDot > 0 AndAlso mFields.Find(pIndex) Is Nothing Then
                CType(GetValue(pIndex.Substring(0, lDot)), ISAFObject).Field(pIndex.Substring(lDot + 1)) = pValue
                Exit Sub
            End If
            If mBuffer Is Nothing Then
                If mPos < 0 OrElse mPos >= mRows.Count Then Err.Raise(-2147220889, "SAFServer", "No current record")
                mBuffer = New Dictionary(Of String, Object)(mRows(mPos), StringComparer.OrdinalIgnoreCase)
                mChanged.Clear()
            End If
            Dim lField As SAFField = mFields.Find(pIndex)
            mBuffer(pIndex) = Typed(If(lField IsNot Nothing AndAlso CInt(lField.FType) = 0, Nothing, lField), pValue)
            mChanged.Add(pIndex)
            mValid = True
        End Sub

        Public Function AddNew() As Boolean Implements ISAFObject.AddNew
            mBuffer = NewRow()
            For Each lField As SAFField In mFields.List
                If lField.IsLink OrElse CInt(lField.FType) = 0 Then Continue For
                mBuffer(lField.Name) = If(lField.DefaultValue IsNot Nothing, Typed(lField, lField.DefaultValue), If(IsLinkID(lField), DBNull.Value, EmptyValue(lField)))
            Next
            mBuffer("ID") = DBNull.Value
            mIsNew = True
            mChanged.Clear()
            mValid = True
            mPos = mRows.Count
            Return True
        End Function

        Public Function CancelUpdate() As Boolean Implements ISAFObject.CancelUpdate
            If mBuffer Is Nothing Then Return False
            mBuffer = Nothing
            mChanged.Clear()
            If mIsNew Then mPos = Math.Max(mRows.Count - 1, 0)
            mIsNew = False
            Return True
        End Function

        ''' <summary>No mandatory field of the current record is empty (Null); the key is given on saving.</summary>
        Public ReadOnly Property IsValid As Boolean Implements ISAFObject.IsValid
            Get
                If Not mValid Then Return False
                Dim lRow As Dictionary(Of String, Object) = CurrentRow()
                If lRow Is Nothing Then Return True
                For Each lField As SAFField In mFields.List
                    If Not lField.Has(MarkMandatory) OrElse lField.IsLink OrElse lField.Name.Equals("ID", StringComparison.OrdinalIgnoreCase) Then Continue For
                    Dim lValue As Object = Nothing
                    If Not lRow.TryGetValue(lField.Name, lValue) OrElse IsDBNull(lValue) Then
                        mErrorDescription = mConnect.Parent.Translate(lField.Name) & " " & mConnect.Parent.Translate("Err_MustHaveAValue")
                        Return False
                    End If
                Next
                Return True
            End Get
        End Property

        ''' <summary>Writes the edited record: an INSERT for a new one, whose ID the table (or for a document, GDocument) gives.</summary>
        Public Function Update() As Boolean Implements ISAFObject.Update
            If mReadOnly Then Err.Raise(-2147220890, "SAFServer", "The recordset is read-only")
            If mBuffer Is Nothing Then Return True
            FillCurrencyTwins()
            If Not If(mParent, Me).IsValid Then Return False
            Dim lDocName As String = ""
            Dim lTable As String = SaveTable(lDocName)
            Dim lColumns As List(Of String) = TableColumns(lTable)
            Dim lNames As New List(Of String), lValues As New List(Of Object)
            For Each lPair As KeyValuePair(Of String, Object) In mBuffer
                Dim lField As SAFField = mFields.Find(lPair.Key)
                If lField IsNot Nothing AndAlso (lField.IsLink OrElse (lDocName = "" AndAlso lField.Has(MarkDontSave))) Then Continue For
                If lPair.Key.Equals("ID", StringComparison.OrdinalIgnoreCase) OrElse (lDocName <> "" AndAlso lPair.Key.Equals("DocName", StringComparison.OrdinalIgnoreCase)) Then Continue For
                If lColumns.Exists(Function(c) c.Equals(lPair.Key, StringComparison.OrdinalIgnoreCase)) Then lNames.Add(lPair.Key) : lValues.Add(lPair.Value)
            Next
            If lDocName <> "" Then
                lNames.Add("DocName") : lValues.Add(lDocName)
                If mIsNew AndAlso IsDBNull(If(mBuffer("ID"), DBNull.Value)) Then mBuffer("ID") = GDocumentService.Register(mConnect, lDocName, mBuffer)
            End If
            Dim lParams As New List(Of String)
            For i As Integer = 0 To lNames.Count - 1
                lParams.Add("@p" & i)
            Next
            lValues.Add(mBuffer("ID"))
            If mIsNew Then
                Dim lHasID As Boolean = Not IsDBNull(If(mBuffer("ID"), DBNull.Value))
                mConnect.ExecuteSQL("INSERT INTO " & lTable & " ([" & String.Join("], [", lNames) & "]" & If(lHasID, ", ID", "") & ") VALUES (" &
                    String.Join(", ", lParams) & If(lHasID, ", @p" & lNames.Count, "") & ")", , lValues.ToArray())
                If Not lHasID Then
                    Using lCommand As SqliteCommand = mConnect.Command("SELECT last_insert_rowid()", Nothing)
                        mBuffer("ID") = CInt(CLng(lCommand.ExecuteScalar()))
                    End Using
                End If
                mRows.Add(mBuffer)
                mPos = mRows.Count - 1
            Else
                mConnect.ExecuteSQL("UPDATE " & lTable & " SET " & String.Join(", ", lNames.Select(Function(n, i) "[" & n & "]=@p" & i)) & " WHERE ID=@p" & lNames.Count, , lValues.ToArray())
                mRows(mPos) = mBuffer
            End If
            mBuffer = Nothing
            mIsNew = False
            Return True
        End Function

        ' An amount X with XBASE and XREF twins: a changed X gives the base amount (the document's
        ' currency is the base one) and the base amount gives the reference one, at the rate of
        ' the reference currency (GRCurrency/RefCurrency), unless the caller set them itself.
        Private Sub FillCurrencyTwins()
            Dim lRate As Decimal = -1
            For Each lField As SAFField In mFields.List.ToArray()
                Dim lName As String = lField.Name
                If mFields.Find(lName & "BASE") Is Nothing OrElse mFields.Find(lName & "REF") Is Nothing Then Continue For
                If mChanged.Contains(lName) AndAlso Not mChanged.Contains(lName & "BASE") Then mBuffer(lName & "BASE") = mBuffer(lName)
                If (mChanged.Contains(lName) OrElse mChanged.Contains(lName & "BASE")) AndAlso Not mChanged.Contains(lName & "REF") Then
                    If lRate < 0 Then lRate = ServFunctions.CurRate(mConnect, CInt(mConnect.GetOption(0, "GRCurrency", "RefCurrency", 0)), Now)
                    Dim lBase As Object = mBuffer(lName & "BASE")
                    mBuffer(lName & "REF") = If(IsDBNull(lBase) OrElse lBase Is Nothing, lBase, If(lRate = 0, CDec(lBase), Math.Round(CDec(lBase) / lRate, 2)))
                End If
            Next
            mChanged.Clear()
        End Sub

        Public Function Delete() As Boolean Implements ISAFObject.Delete
            If mReadOnly Then Err.Raise(-2147220890, "SAFServer", "The recordset is read-only")
            Dim lRow As Dictionary(Of String, Object) = CurrentRow()
            If lRow Is Nothing OrElse mIsNew Then Return False
            Dim lDocName As String = ""
            mConnect.ExecuteSQL("DELETE FROM " & SaveTable(lDocName) & " WHERE ID=@p0", , New Object() {lRow("ID")})
            If lDocName <> "" Then mConnect.ExecuteSQL("DELETE FROM GDocument WHERE ID=@p0", , New Object() {lRow("ID")})
            mConnect.DeleteLinked(mFields, CStr(lRow("ID")), False)
            mBuffer = Nothing
            mRows.RemoveAt(mPos)
            Return True
        End Function

        Public Function Requery(Optional ByVal memberQuery As Boolean = True, Optional ByVal deep As Boolean = False, Optional ByVal localQuery As Boolean = False) As Boolean Implements ISAFObject.Requery
            Dim lSQL As String = mQuery
            If mFilter <> "" Then lSQL = "SELECT * FROM (" & lSQL & ") WHERE " & mFilter
            If mOrder <> "" Then lSQL &= " ORDER BY " & mOrder
            Load(lSQL, Nothing)
            Return True
        End Function

        Public Function Init() As Boolean Implements ISAFObject.Init
            Return Requery()
        End Function

        Public Function FirstRec() As Boolean Implements ISAFObject.FirstRec
            mBuffer = Nothing : mPos = 0 : mValid = True
            Return Not EOF
        End Function

        Public Function LastRec() As Boolean Implements ISAFObject.LastRec
            mBuffer = Nothing : mPos = mRows.Count - 1 : mValid = True
            Return Not BOF
        End Function

        Public Function NextRec() As Boolean Implements ISAFObject.NextRec
            mBuffer = Nothing : mPos = Math.Min(mPos + 1, mRows.Count) : mValid = True
            Return Not EOF
        End Function

        Public Function PrevRec() As Boolean Implements ISAFObject.PrevRec
            mBuffer = Nothing : mPos = Math.Max(mPos - 1, -1) : mValid = True
            Return Not BOF
        End Function

        Public Function Move(ByVal off As Integer, Optional ByVal start As Object = Nothing) As Boolean Implements ISAFObject.Move
            mBuffer = Nothing
            mPos = Math.Max(-1, Math.Min(mRows.Count, If(start Is Nothing, mPos, CInt(start)) + off))
            Return Not EOF AndAlso Not BOF
        End Function

        ''' <summary>Moves to the next record from the first whose Field=Value (or Field='Value') holds.</summary>
        Public Function Find(ByVal vFind As String, Optional ByVal direction As SAFFindDirectionEnum = 0) As Boolean Implements ISAFObject.Find
            Dim m As Match = Regex.Match(vFind, "^\s*(\w+)\s*=\s*'?(.*?)'?\s*$")
            If Not m.Success Then Return False
            mBuffer = Nothing
            For i As Integer = 0 To mRows.Count - 1
                Dim lValue As Object = Nothing
                If mRows(i).TryGetValue(m.Groups(1).Value, lValue) AndAlso String.Equals(Convert.ToString(lValue, CultureInfo.InvariantCulture), m.Groups(2).Value, StringComparison.OrdinalIgnoreCase) Then
                    mPos = i
                    Return True
                End If
            Next
            mPos = mRows.Count
            Return False
        End Function

        Public ReadOnly Property EOF As Boolean Implements ISAFObject.EOF
            Get
                Return mBuffer Is Nothing AndAlso mPos >= mRows.Count
            End Get
        End Property

        Public ReadOnly Property BOF As Boolean Implements ISAFObject.BOF
            Get
                Return mBuffer Is Nothing AndAlso (mPos < 0 OrElse mRows.Count = 0)
            End Get
        End Property

        Public ReadOnly Property Count As Integer Implements ISAFObject.Count
            Get
                Return mRows.Count
            End Get
        End Property

        Public Property Bookmark As Object Implements ISAFObject.Bookmark
            Get
                Return mPos
            End Get
            Set(ByVal value As Object)
                mBuffer = Nothing
                mPos = CInt(value)
            End Set
        End Property

        Public Function GetRows(Optional ByVal rows As Integer = -1, Optional ByVal start As Object = Nothing, Optional ByVal fields As Object = Nothing, Optional ByVal includeBookmarks As Boolean = True) As Object Implements ISAFObject.GetRows
            Dim lFirst As Integer = If(start Is Nothing, Math.Max(mPos, 0), CInt(start))
            Dim lCount As Integer = If(rows < 0, mRows.Count - lFirst, Math.Min(rows, mRows.Count - lFirst))
            Dim lNames As List(Of String) = If(mColumns.Count > 0, mColumns, mFields.List.FindAll(Function(f) Not f.IsLink).ConvertAll(Function(f) f.Name))
            Dim lResult(lNames.Count - 1, Math.Max(lCount, 1) - 1) As Object
            For r As Integer = 0 To lCount - 1
                For c As Integer = 0 To lNames.Count - 1
                    Dim lValue As Object = Nothing
                    mRows(lFirst + r).TryGetValue(lNames(c), lValue)
                    lResult(c, r) = lValue
                Next
            Next
            mPos = lFirst + lCount
            Return lResult
        End Function

        Public ReadOnly Property Fields As ISAFFields Implements ISAFObject.Fields
            Get
                Return mFields
            End Get
        End Property

        Public Function ChangeStructure(ByVal newFields As ISAFFields) As Boolean Implements ISAFObject.ChangeStructure
            mFields.Clear()
            For i As Integer = 0 To newFields.Count - 1
                mFields.Add(newFields(i))
            Next
            Return True
        End Function

        Public Property Query As String Implements ISAFObject.Query
            Get
                Return mQuery
            End Get
            Set(ByVal value As String)
                mQuery = value
            End Set
        End Property

        Public Property Filter As String Implements ISAFObject.Filter
            Get
                Return mFilter
            End Get
            Set(ByVal value As String)
                mFilter = value
            End Set
        End Property

        Public Property Order As String Implements ISAFObject.Order
            Get
                Return mOrder
            End Get
            Set(ByVal value As String)
                mOrder = value
            End Set
        End Property

        Private Function GetAttribute(ByVal pIndex As Integer) As Object
            Dim lValue As Object = Nothing
            mAttributes.TryGetValue(pIndex, lValue)
            Return lValue
        End Function

        ''' <summary>IsNew, the error text and the valid mark are the record's; other attributes keep what was set.</summary>
        Public Property Attributes(ByVal index As ISAFObjectAttributeEnum) As Object Implements ISAFObject.Attributes
            Get
                Select Case CInt(index)
                    Case AttrIsNew : Return mIsNew
                    Case AttrError : Return mErrorDescription
                    Case AttrValid : Return mValid
                End Select
                Return GetAttribute(index)
            End Get
            Set(ByVal value As Object)
                let_Attributes(index, value)
            End Set
        End Property

        Public Sub let_Attributes(ByVal pIndex As ISAFObjectAttributeEnum, ByVal pValue As Object) Implements ISAFObject.let_Attributes
            Select Case CInt(pIndex)
                Case AttrError
                    ' An error text set on the record (a refused save) marks it invalid too.
                    mErrorDescription = CStr(pValue)
                    If mErrorDescription <> "" Then mValid = False
                Case AttrValid : mValid = CBool(pValue)
                Case AttrIsNew
                Case Else : mAttributes(pIndex) = pValue
            End Select
        End Sub

        ''' <summary>UpdateTableStruc builds the table; logging switches have nothing to do here; other names are unknown.</summary>
        Public Overridable Function Execute(ByVal name As String, Optional ByRef params As ISAFParams = Nothing, Optional ByVal pID As Integer = 0) As Object Implements ISAFObject.Execute
            Select Case name
                Case "UpdateTableStruc"
                    If CStr(ServFunctions.ParamsValue(params, "Action") & "") = "Update_View" Then Return True
                    Return UpdateTableStruc()
                Case "AfterUpdate"
                    ' A document of another module hands its saved record on to the document service.
                    Dim lDocName As String = ""
                    SaveTable(lDocName)
                    If lDocName = "" OrElse EOF Then Return True
                    Dim lParams As ISAFParams = mConnect.Parent.newISAFParams()
                    ServFunctions.ParamsValue(lParams, "DocObj") = If(mParent, Me)
                    Return New GDocumentService(mConnect).Execute("AfterUpdate", lParams)
                Case "DisableLogging", "EnableLogging"
                    Return True
                Case Else
                    Err.Raise(-2147220888, "SAFServer", mKind & ": unknown command " & name)
                    Return Nothing
            End Select
        End Function

        Public ReadOnly Property SAFType As String Implements ISAFObject.SAFType
            Get
                If mParent IsNot Nothing Then Return mParent.SAFType
                Return mKind
            End Get
        End Property

        Public ReadOnly Property LinkProperty As ISAFProperty Implements ISAFObject.LinkProperty
            Get
                Return mLinkProperty
            End Get
        End Property

        Public Property Tag As Object Implements ISAFObject.Tag

        Public Property SAFConnect As ISAFConnect Implements ISAFObject.SAFConnect
            Get
                Return mConnect
            End Get
            Set(ByVal value As ISAFConnect)
            End Set
        End Property

        Public Property Parent As ISAFObject Implements ISAFObject.Parent
            Get
                Return mParent
            End Get
            Set(ByVal value As ISAFObject)
                mParent = value
            End Set
        End Property
#End Region

    End Class

End Namespace
