Imports Mellaria.SAF.Server
Imports Mellaria.SAF.Host
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.ServFunctions

''' <summary>The server stand-in on a new temporary database that the setup has built, as the host joins it.</summary>
Public Class TestServer
    Public ReadOnly Server As SAFServer
    Public ReadOnly Host As New HostCallback
    Public ReadOnly DatabaseFile As String = IO.Path.Combine(IO.Path.GetTempPath(), "wages-" & Guid.NewGuid().ToString("N") & ".db")

    Public Sub New()
        Server = New SAFServer(DatabaseFile)
        Server.Setup(GetType(Mellaria.SAF.SAFWages.WDAccount).Assembly)
        Server.SAFConnect.Attributes(ISAFConnectAttributeEnum.CBObject) = Host
    End Sub

    ''' <summary>Adds a record through the kind's object and returns its ID.</summary>
    Public Function Add(ByVal pKind As String, ByVal ParamArray pValues() As Object) As Integer
        Dim lObject As ISAFObject = Program.NewRecord(Server, pKind, "", Nothing)
        For i As Integer = 0 To pValues.Length - 1 Step 2
            lObject.Field(CStr(pValues(i))) = pValues(i + 1)
        Next
        Assert.True(lObject.Update(), Program.Refusal(lObject))
        Program.AfterUpdate(Server, lObject)
        Return CInt(lObject.Field("ID"))
    End Function

    ''' <summary>Runs a kind's command as the host does, with an ID and parameters; the params come back.</summary>
    Public Function Run(ByVal pKind As String, ByVal pCommand As String, ByVal pID As Integer, ByVal ParamArray pValues() As Object) As ISAFParams
        Dim lParams As ISAFParams = Server.newISAFParams()
        ParamsValue(lParams, "ID", "1") = pID
        ParamsValue(lParams, "CallBack") = Host
        For i As Integer = 0 To pValues.Length - 1 Step 2
            ParamsValue(lParams, CStr(pValues(i))) = pValues(i + 1)
        Next
        Server.InitObject(pKind, "", "ID=" & pID).Execute(pCommand, lParams)
        Return lParams
    End Function

    Public Sub SetOption(ByVal pSection As String, ByVal pName As String, ByVal pValue As Object)
        Server.SAFConnect.SetUserOption(0, pSection, pName, pValue)
    End Sub

    ''' <summary>A person with a monthly salary account from 2024, and the document options a wage run needs.</summary>
    Public Function Employee(ByVal pCode As String, ByVal pSalary As Decimal) As Integer
        Employee = Add("WRPerson", "Code", pCode, "Name", pCode, "WorkDays", "12345", "WorkBeginDate", #1/1/2020#)
        Dim lAccount As Object = Scalar("SELECT ID FROM WRPayAccount WHERE Code='SALARY'")
        If lAccount Is Nothing Then lAccount = Add("WRPayAccount", "Code", "SALARY", "Name", "Salary")
        Add("WRPersonAccount", "IDWRPerson", Employee, "IDWRPayAccount", lAccount, "BeginDate", #1/1/2024#, "Amount", pSalary)
        For Each lKind As String In New String() {"WDHoldback", "WDPayout"}
            SetOption(lKind, "GRDocType", 1)
            SetOption(lKind, "GRDocSeries", 1)
        Next
    End Function

    Public Function Scalar(ByVal pSQL As String) As Object
        Dim lRS As ISAFObject = Server.InitObject(pSQL)
        Return If(lRS.EOF, Nothing, lRS.Field(lRS.Fields(0).Name))
    End Function
End Class
