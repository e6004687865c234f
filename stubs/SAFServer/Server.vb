' The SAF server stand-in (the host is not here): ISAFServer and ISAFConnect over one SQLite
' database file. It makes the module's classes by their ProgId, hands each a connection and a
' generic data object, and runs the SQL they write after one translation step.
Imports System.Reflection
Imports System.Text.RegularExpressions
Imports System.Runtime.InteropServices
Imports Microsoft.Data.Sqlite
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib

Namespace Mellaria.SAF.Server

    Public Class SAFServer
        Implements ISAFServer

        ''' <summary>The licence cap on persons: the one the module itself applies on a terminal server.</summary>
        Public Const AllowedPersons As Integer = 5

        Private ReadOnly mConnect As SAFConnect

        Public Sub New(ByVal pDatabaseFile As String, Optional ByVal pUserID As Integer = 1)
            mConnect = New SAFConnect(Me, pDatabaseFile, pUserID)
        End Sub

        Public ReadOnly Property SAFConnect As ISAFConnect Implements ISAFServer.SAFConnect
            Get
                Return mConnect
            End Get
        End Property

        Public ReadOnly Property Attributes(ByVal index As SAFServerAttributeEnum) As Object Implements ISAFServer.Attributes
            Get
                Select Case index
                    Case SAFServerAttributeEnum.TerminalServiceSvr : Return False
                    Case SAFServerAttributeEnum.ChangeAllowedPersons : Return AllowedPersons
                    Case SAFServerAttributeEnum.Language : Return 1
                End Select
                Return Nothing
            End Get
        End Property

        ''' <summary>There is no dictionary here: a text comes back as its key.</summary>
        Public Function Translate(ByVal pKey As String, Optional ByVal pLanguage As SAFLanguageEnum = 0, Optional ByVal pLanguage2 As SAFLanguageEnum = 0) As String Implements ISAFServer.Translate
            Return pKey
        End Function

        Public Function newISAFParams() As ISAFParams Implements ISAFServer.newISAFParams
            Return New SAFParams
        End Function

        ''' <summary>
        ''' Sets the database up: the schema file beside the module (the tables and views of other
        ''' modules), then every class's UpdateTableStruc, as Update_Table and then Update_View; the
        ''' option Database/LastStrucChange then holds the day of the update.
        ''' </summary>
        Public Sub Setup(ByVal pModule As Assembly)
            mConnect.ExecuteSQL(IO.File.ReadAllText(IO.Path.Combine(IO.Path.GetDirectoryName(pModule.Location), "Schema.sql")))
            Dim lObjects As New List(Of ISAFObject)
            For Each lType As Type In pModule.GetExportedTypes()
                If lType.GetCustomAttribute(Of ProgIdAttribute)() IsNot Nothing AndAlso GetType(ISAFObject).IsAssignableFrom(lType) Then lObjects.Add(NewObject(lType.Name))
            Next
            For Each lAction As String In New String() {"Update_Table", "Update_View"}
                For Each lObject As ISAFObject In lObjects
                    Dim lParams As ISAFParams = newISAFParams()
                    ServFunctions.ParamsValue(lParams, "Action") = lAction
                    lObject.Execute("UpdateTableStruc", lParams)
                Next
            Next
            ' The structure is now today's, as the server records after an update.
            mConnect.SetUserOption(0, "Database", "LastStrucChange", CInt(Date.Today.ToOADate()))
        End Sub

        ''' <summary>The module's class whose ProgId is Name_NET.Name (or whose name is Name), or Nothing.</summary>
        Public Shared Function FindClass(ByVal pName As String) As Type
            For Each lAssembly As Assembly In AppDomain.CurrentDomain.GetAssemblies()
                If lAssembly.IsDynamic Then Continue For
                For Each lType As Type In lAssembly.GetExportedTypes()
                    If Not GetType(ISAFObject).IsAssignableFrom(lType) OrElse lType.IsInterface OrElse lType.IsAbstract Then Continue For
                    Dim lProgId As ProgIdAttribute = lType.GetCustomAttribute(Of ProgIdAttribute)()
                    If (lProgId IsNot Nothing AndAlso String.Equals(lProgId.Value, pName & "_NET." & pName, StringComparison.OrdinalIgnoreCase)) OrElse
                       (lProgId Is Nothing AndAlso String.Equals(lType.Name, pName, StringComparison.OrdinalIgnoreCase)) Then Return lType
                Next
            Next
            Return Nothing
        End Function

        ''' <summary>A new object of a kind: the module's class with its connection set, else a generic data object on the kind's table.</summary>
        Public Function NewObject(ByVal pName As String) As ISAFObject Implements ISAFServer.NewObject
            If String.Equals(pName, "GDocument", StringComparison.OrdinalIgnoreCase) Then Return New GDocumentService(mConnect)
            If String.Equals(pName, "BRPeriod", StringComparison.OrdinalIgnoreCase) Then Return New BRPeriodService(mConnect)
            Dim lType As Type = FindClass(pName)
            Dim lObject As ISAFObject
            If lType Is Nothing Then
                Dim lData As New SAFData(mConnect, pName)
                lData.Query = "SELECT * FROM " & pName
                lObject = lData
            Else
                lObject = CType(Activator.CreateInstance(lType), ISAFObject)
                lObject.SAFConnect = mConnect
            End If
            Return lObject
        End Function

        ''' <summary>A kind's records (filter and order applied), or the rows of a SELECT as a read-only recordset.</summary>
        Public Function InitObject(ByVal pName As String, Optional ByVal pOrder As String = "", Optional ByVal pFilter As String = "", Optional ByVal pFields As String = "", Optional ByVal pType As SAFRecordSetType = 0, Optional ByVal pValues As Object() = Nothing) As ISAFObject Implements ISAFServer.InitObject
            If System.Text.RegularExpressions.Regex.IsMatch(pName, "^\s*(SELECT|WITH)\b", System.Text.RegularExpressions.RegexOptions.IgnoreCase) Then
                Dim lData As New SAFData(mConnect, "")
                lData.Open(pName, pValues)
                Return lData
            End If
            Dim lObject As ISAFObject = NewObject(pName)
            lObject.Order = If(pOrder, "")
            lObject.Filter = If(pFilter, "")
            lObject.Init()
            Return lObject
        End Function
    End Class

    Public Class SAFConnect
        Implements ISAFConnect

        Private ReadOnly mServer As SAFServer
        Private ReadOnly mUserID As Integer
        Private ReadOnly mAttributes As New Dictionary(Of Integer, Object)
        Friend ReadOnly Connection As SqliteConnection

        Public Sub New(ByVal pServer As SAFServer, ByVal pDatabaseFile As String, ByVal pUserID As Integer)
            mServer = pServer
            mUserID = pUserID
            Connection = New SqliteConnection("Data Source=" & pDatabaseFile)
            Connection.Open()
            RegisterFunctions(Connection)
        End Sub

        Public ReadOnly Property Parent As ISAFServer Implements ISAFConnect.Parent
            Get
                Return mServer
            End Get
        End Property

        Public ReadOnly Property UserID As Integer Implements ISAFConnect.UserID
            Get
                Return mUserID
            End Get
        End Property

        ''' <summary>CBObject holds the host's callback; the others hold what was set.</summary>
        Public Property Attributes(ByVal index As ISAFConnectAttributeEnum) As Object Implements ISAFConnect.Attributes
            Get
                Dim lValue As Object = Nothing
                mAttributes.TryGetValue(index, lValue)
                If lValue Is Nothing AndAlso index = ISAFConnectAttributeEnum.Language Then Return 1
                Return lValue
            End Get
            Set(ByVal value As Object)
                mAttributes(index) = value
            End Set
        End Property

        Friend Function Command(ByVal pSQL As String, ByVal pValues As Object()) As SqliteCommand
            Dim lCommand As SqliteCommand = Connection.CreateCommand()
            lCommand.CommandText = Translate(pSQL)
            If Environment.GetEnvironmentVariable("SAF_TRACE") <> "" Then Console.Error.WriteLine("SQL: " & lCommand.CommandText)
            If pValues IsNot Nothing Then
                For i As Integer = 0 To pValues.Length - 1
                    lCommand.Parameters.AddWithValue("@p" & i, SAFData.ToDb(pValues(i)))
                Next
            End If
            Return lCommand
        End Function

        ''' <summary>Runs a statement; a DELETE FROM a kind's table with the cascade option deletes the rows its links reach too.</summary>
        Public Function ExecuteSQL(ByVal pSQL As String, Optional ByVal pOptions As SQLExecuteEnum = 0, Optional ByVal pValues As Object() = Nothing) As Object Implements ISAFConnect.ExecuteSQL
            Dim lDelete As Match = Regex.Match(pSQL, "^\s*DELETE\s+FROM\s+(?:dbo\.)?(\w+)(.*)$", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
            Dim lIDs As String = If(pOptions = SQLExecuteEnum.SQLExecute_Cascade AndAlso lDelete.Success, IDList("SELECT ID FROM " & lDelete.Groups(1).Value & lDelete.Groups(2).Value, pValues), "")
            Using lCommand As SqliteCommand = Command(pSQL, pValues)
                Try
                    ExecuteSQL = lCommand.ExecuteNonQuery()
                Catch ex As SqliteException
                    Throw Failure(ex, lCommand)
                End Try
            End Using
            If lIDs <> "" Then DeleteLinked(mServer.NewObject(lDelete.Groups(1).Value).Fields, lIDs, True)
        End Function

        ' The first column of a SELECT's rows, as a list for IN (...).
        Private Function IDList(ByVal pSQL As String, Optional ByVal pValues As Object() = Nothing) As String
            Dim lIDs As New List(Of String)
            Using lCommand As SqliteCommand = Command(pSQL, pValues)
                Using lReader As SqliteDataReader = lCommand.ExecuteReader()
                    Do While lReader.Read()
                        If Not lReader.IsDBNull(0) Then lIDs.Add(CStr(lReader.GetInt64(0)))
                    Loop
                End Using
            End Using
            Return String.Join(",", lIDs)
        End Function

        ''' <summary>
        ''' Deletes the rows that the link fields of the records pIDs reach through their ID (a link
        ''' whose LinkProperty.Value is ID): every such link when pAll (the cascade option), else those
        ''' marked cascading; so do the rows that link to the rows deleted, which were their content.
        ''' </summary>
        Friend Sub DeleteLinked(ByVal pFields As ISAFFields, ByVal pIDs As String, ByVal pAll As Boolean)
            For i As Integer = 0 To pFields.Count - 1
                Dim lLink As ISAFField = pFields(i)
                If lLink.LinkObject = "" OrElse Not String.Equals(CStr(lLink.LinkProperty.Value), "ID", StringComparison.OrdinalIgnoreCase) Then Continue For
                If Not pAll AndAlso (lLink.LinkAttributes And LinkAttributeEnum.SAFCascade) = 0 Then Continue For
                Dim lChild As ISAFObject = mServer.NewObject(lLink.LinkObject)
                Dim lTable As String = Regex.Match(lChild.Query, "\bFROM\s+(?:dbo\.)?(\w+)", RegexOptions.IgnoreCase).Groups(1).Value
                If IDList("SELECT COUNT(*) FROM sqlite_master M, pragma_table_info(M.name) C WHERE M.type='table' AND M.name=@p0 AND C.name IN ('ID', @p1) HAVING COUNT(*)=2", New Object() {lTable, lLink.LinkProperty.Name}) = "" Then Continue For
                Dim lIDs As String = IDList("SELECT ID FROM " & lTable & " WHERE [" & lLink.LinkProperty.Name & "] IN (" & pIDs & ")")
                If lIDs = "" Then Continue For
                ExecuteSQL("DELETE FROM " & lTable & " WHERE ID IN (" & lIDs & ")")
                DeleteLinked(lChild.Fields, lIDs, True)
            Next
        End Sub

        ' The error of a failed statement, with its SQL; SAF_TRACE prints it.
        Friend Shared Function Failure(ByVal pError As SqliteException, ByVal pCommand As SqliteCommand) As Exception
            If Environment.GetEnvironmentVariable("SAF_TRACE") <> "" Then Console.Error.WriteLine("ERROR: " & pError.Message)
            ' A unique key's violation reads as the database server words it.
            Return New InvalidOperationException(If(pError.SqliteExtendedErrorCode = 2067, "Cannot insert duplicate key row: ", "") & pError.Message & " in: " & pCommand.CommandText, pError)
        End Function

        Public Function GetISAFObjectImpl() As ISAFObject Implements ISAFConnect.GetISAFObjectImpl
            Return New SAFData(Me, "")
        End Function

        ''' <summary>Options live in SAFOption: user 0 holds the company-wide values.</summary>
        Public Function GetOption(ByVal pUserID As Integer, ByVal pSection As String, ByVal pName As String, Optional ByVal pDefault As Object = Nothing, Optional ByVal pRefresh As Boolean = False) As Object Implements ISAFConnect.GetOption
            Return GetUserOption(0, pSection, pName, pDefault, pRefresh)
        End Function

        Public Function GetUserOption(ByVal pUserID As Integer, ByVal pSection As String, ByVal pName As String, Optional ByVal pDefault As Object = Nothing, Optional ByVal pRefresh As Boolean = False) As Object Implements ISAFConnect.GetUserOption
            Using lCommand As SqliteCommand = Command("SELECT Value FROM SAFOption WHERE IDSAFUser IN (@p0, 0) AND Section=@p1 AND Name=@p2 ORDER BY IDSAFUser DESC", New Object() {pUserID, pSection, pName})
                Dim lValue As Object = lCommand.ExecuteScalar()
                If lValue Is Nothing OrElse IsDBNull(lValue) Then Return If(pDefault, 0)
                Return lValue
            End Using
        End Function

        Public Sub SetUserOption(ByVal pUserID As Integer, ByVal pSection As String, ByVal pName As String, ByVal pValue As Object, Optional ByVal pRefresh As Boolean = False) Implements ISAFConnect.SetUserOption
            ExecuteSQL("DELETE FROM SAFOption WHERE IDSAFUser=@p0 AND Section=@p1 AND Name=@p2", , New Object() {pUserID, pSection, pName})
            ExecuteSQL("INSERT INTO SAFOption (IDSAFUser, Section, Name, Value) VALUES (@p0, @p1, @p2, @p3)", , New Object() {pUserID, pSection, pName, pValue})
        End Sub

        Public Sub WriteLog(ByVal pAction As LogActionEnum, ByVal pObjectType As String, ByVal pID As Object, ByVal pText As String, Optional ByVal pCode As Object = Nothing, Optional ByVal pUserID As Integer = 0) Implements ISAFConnect.WriteLog
            ExecuteSQL("INSERT INTO SAFLog (IDSAFUser, LogTime, ObjectType, IDObject, LogText) VALUES (@p0, @p1, @p2, @p3, @p4)", , New Object() {mUserID, Now, pObjectType, pID, pText})
        End Sub

        ''' <summary>The audit level set in option Audit/Section.Name, masked.</summary>
        Public Function GetAudit(ByVal pUserID As Integer, ByVal pSection As String, ByVal pName As String, Optional ByVal pDefault As Integer = 0, Optional ByVal pMask As Integer = 0) As Integer Implements ISAFConnect.GetAudit
            Dim lLevel As Integer = CInt(GetOption(0, "Audit", pSection & "." & pName, pDefault))
            Return If(pMask = 0, lLevel, lLevel And pMask)
        End Function

        ''' <summary>CreateView makes the view Name from Select; stored procedures are not available in SQLite.</summary>
        Public Function Execute(ByVal pName As String, Optional ByRef pParams As ISAFParams = Nothing) As Object Implements ISAFConnect.Execute
            Select Case pName
                Case "CreateView"
                    ExecuteSQL("DROP VIEW IF EXISTS " & CStr(ServFunctions.ParamsValue(pParams, "Name")))
                    ExecuteSQL("CREATE VIEW " & CStr(ServFunctions.ParamsValue(pParams, "Name")) & " AS " & CStr(ServFunctions.ParamsValue(pParams, "Select")))
                    Return True
                Case "RefreshCache"
                    Return True
                Case Else
                    Err.Raise(-2147220883, "SAFServer", pName & " " & CStr(ServFunctions.ParamsValue(pParams, "Name")) & ": not available in SQLite")
                    Return Nothing
            End Select
        End Function
    End Class

End Namespace
