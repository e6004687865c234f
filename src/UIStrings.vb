Option Compare Text

''' <summary>
''' The module's own interface texts: the language the host reports, and the texts by their
''' identifiers, with %1, %2 ... filled from the arguments.
''' </summary>
Public Module UIStrings

    Public Enum safStrings
        str_BQS_ComputingQuery
        str_BQS_ComputingFormulas
        strWQCodeNotFound
        strWorkQuotationCodeNotFound
        strPeriodCodeNotFound
        strPeriodDoesntExist
    End Enum

    Public gSAFLanguage As Object

    Private mStrings As Dictionary(Of safStrings, String)

    ''' <summary>
    ''' Loads the texts of gSAFLanguage. Only English texts are kept, so every language reads them.
    ''' </summary>
    Public Sub LoadSAFStrings()
        mStrings = New Dictionary(Of safStrings, String) From {
            {safStrings.str_BQS_ComputingQuery, "Computing query"},
            {safStrings.str_BQS_ComputingFormulas, "Computing formulas"},
            {safStrings.strWQCodeNotFound, "Formula code %1 not found"},
            {safStrings.strWorkQuotationCodeNotFound, "Query code %1 not found"},
            {safStrings.strPeriodCodeNotFound, "Period code %1 not found"},
            {safStrings.strPeriodDoesntExist, "Period %1 does not exist"}}
    End Sub

    Public Function SStr(ByVal pID As safStrings, ByVal ParamArray pArgs() As Object) As String
        If mStrings Is Nothing Then LoadSAFStrings()
        SStr = mStrings(pID)
        For i As Integer = 0 To pArgs.Length - 1
            SStr = Replace(SStr, "%" & (i + 1), CStr(pArgs(i)))
        Next
    End Function

End Module
