' Part of the SAF server stand-in: the GDocument document service of another module, with the
' members the wages module calls. Every document is registered in GDocument, whose ID it takes.
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib

Namespace Mellaria.SAF.Server

    Public Class GDocumentService
        Inherits SAFData

        Public Sub New(ByVal pConnect As SAFConnect)
            MyBase.New(pConnect, "GDocument")
            Query = "SELECT * FROM GDocument"
        End Sub

        ' The GDocument columns a document's values fill.
        Private Shared Function Columns(ByVal pConnect As SAFConnect, ByVal pValues As Func(Of String, Object), ByRef pNames As List(Of String), ByRef pArgs As List(Of Object)) As Boolean
            pNames = New List(Of String) : pArgs = New List(Of Object)
            Dim lRS As ISAFObject = pConnect.Parent.InitObject("SELECT name FROM pragma_table_info('GDocument') WHERE name<>'ID'")
            Do While Not lRS.EOF
                Dim lValue As Object = pValues(CStr(lRS.Field("name")))
                If lValue IsNot Nothing Then pNames.Add(CStr(lRS.Field("name"))) : pArgs.Add(lValue)
                lRS.NextRec()
            Loop
            Return pNames.Count > 0
        End Function

        ''' <summary>Registers a new document of kind pDocName and gives its ID; one without a currency takes the base currency.</summary>
        Friend Shared Function Register(ByVal pConnect As SAFConnect, ByVal pDocName As String, ByVal pRecord As IDictionary(Of String, Object)) As Integer
            Dim lNames As List(Of String) = Nothing, lArgs As List(Of Object) = Nothing
            Columns(pConnect, Function(n) If(n.Equals("DocName", StringComparison.OrdinalIgnoreCase), pDocName, If(pRecord.ContainsKey(n) AndAlso Not IsDBNull(pRecord(n)), pRecord(n), If(n.Equals("IDGRCurrency", StringComparison.OrdinalIgnoreCase), pConnect.GetOption(0, "GRCurrency", "BaseCurrency"), Nothing))), lNames, lArgs)
            pConnect.ExecuteSQL("INSERT INTO GDocument ([" & String.Join("], [", lNames) & "]) VALUES (" & String.Join(", ", lNames.Select(Function(n, i) "@p" & i)) & ")", , lArgs.ToArray())
            Return CInt(pConnect.Parent.InitObject("SELECT last_insert_rowid() AS ID").Field("ID"))
        End Function

        ''' <summary>
        ''' DocUpdate brings the GDocument row of the document in params DocObj up to date (a new one
        ''' is registered when its data object saves it); AfterUpdate does the same for the saved document.
        ''' </summary>
        Public Overrides Function Execute(ByVal name As String, Optional ByRef params As ISAFParams = Nothing, Optional ByVal pID As Integer = 0) As Object
            Dim lConnect As SAFConnect = CType(SAFConnect, SAFConnect)
            Select Case name
                Case "DocUpdate", "AfterUpdate"
                    Dim lDoc As ISAFObject = ServFunctions.ParamsValue(params, "DocObj")
                    If lDoc Is Nothing OrElse lDoc.EOF Then Return name = "AfterUpdate"
                    Dim lDocName As String = CStr(lDoc.Field("DocName"))
                    If lDocName = "" Then lDocName = lDoc.SAFType
                    ' A document without a currency takes the base currency.
                    If name = "DocUpdate" AndAlso lDoc.Fields.Exists("IDGRCurrency") AndAlso CLng(If(lDoc.Field("IDGRCurrency"), 0)) = 0 Then lDoc.Field("IDGRCurrency") = lConnect.GetOption(0, "GRCurrency", "BaseCurrency")
                    ' A new document is registered by its data object's Update, once it is valid.
                    If name = "DocUpdate" AndAlso CBool(lDoc.Attributes(CType(AttrIsNew, ISAFObjectAttributeEnum))) AndAlso CLng(lDoc.Field("ID")) = 0 Then Return True
                    ' Only the values the record holds are written.
                    Dim lNames As List(Of String) = Nothing, lArgs As List(Of Object) = Nothing
                    If Columns(lConnect, Function(n) If(n.Equals("DocName", StringComparison.OrdinalIgnoreCase), lDocName, If(lDoc.Fields.Exists(n) AndAlso lDoc.Field(n) IsNot Nothing, ToDb(lDoc.Field(n)), Nothing)), lNames, lArgs) Then
                        lArgs.Add(lDoc.Field("ID"))
                        lConnect.ExecuteSQL("UPDATE GDocument SET " & String.Join(", ", lNames.Select(Function(n, i) "[" & n & "]=@p" & i)) & " WHERE ID=@p" & lNames.Count, , lArgs.ToArray())
                    End If
                    Return True
                Case "GetExplanation"
                    ' The source documents of the rows in params DocObj, as "DocName DocNo" texts.
                    Dim lRows As ISAFObject = ServFunctions.ParamsValue(params, "DocObj"), lIDs As New List(Of String)
                    Do While Not lRows.EOF
                        lIDs.Add(CLng(lRows.Field("ID")).ToString())
                        lRows.NextRec()
                    Loop
                    Dim lDocs As ISAFObject = lConnect.Parent.InitObject("SELECT DISTINCT G.DocName || ' ' || IFNULL(NULLIF(G.DocNo, 0), G.ID) AS Doc FROM GDocument G INNER JOIN WDocumentRow R ON R.IDWDocument=G.ID WHERE R.ID IN (" & If(lIDs.Count = 0, "0", String.Join(",", lIDs)) & ") ORDER BY 1")
                    Dim lTexts As New List(Of String)
                    Do While Not lDocs.EOF
                        lTexts.Add(CStr(lDocs.Field("Doc")))
                        lDocs.NextRec()
                    Loop
                    Return String.Join(", ", lTexts)
            End Select
            Return MyBase.Execute(name, params, pID)
        End Function
    End Class

End Namespace
