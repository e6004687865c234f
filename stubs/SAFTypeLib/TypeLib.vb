' Stand-in for the SAF host's type library (Mellaria.SAF.SAFTypeLibNET and
' Mellaria.SAF.SAFParamsTypeLib): the interfaces the wages module implements and calls, with
' the signatures its Implements clauses use. The host itself is not here; stubs/SAFServer
' implements these interfaces over SQLite.
Imports Mellaria.SAF.SAFParamsTypeLib

Namespace Mellaria.SAF.SAFParamsTypeLib
    ''' <summary>A tree of named values: each node has a Value and ordered child nodes.</summary>
    Public Interface ISAFParams
        Function Exists(ByVal name As String) As Boolean
        Function Item(ByVal name As String) As ISAFParams
        Function Add(ByVal name As String) As ISAFParams
        Sub Remove(ByVal name As String)
        ReadOnly Property Names() As String()
        Property Value() As Object
        Property ParamsValue(ByVal ParamArray pPath() As Object) As Object
    End Interface
End Namespace

Namespace Mellaria.SAF.SAFTypeLibNET

    Public Interface ISAFProperty
        Property Name() As String
        Property Value() As Object
    End Interface

    Public Interface ISAFFieldAttributes
        Property Attributes(ByVal index As ISAFFieldAttributeEnum) As Object
    End Interface

    ' The field's attributes are set both as a property and through the setter's own name.
    Public Interface ISAFField
        Inherits ISAFFieldAttributes
        Shadows Sub set_Attributes(ByVal index As ISAFFieldAttributeEnum, ByVal value As Object)
        Property Name() As String
        Property FType() As SAFDataType
        Property Size() As Integer
        Property IndexType() As IndexTypeEnum
        Property LinkObject() As String
        Property LinkAttributes() As LinkAttributeEnum
        Property LinkQuery() As String
        ReadOnly Property LinkProperty() As ISAFProperty
        Property DefaultValue() As Object
    End Interface

    Public Interface ISAFFields
        Inherits IEnumerable
        Function newField() As ISAFField
        Sub Add(ByVal field As ISAFField)
        Sub Clear()
        Function Exists(ByVal name As String) As Boolean
        ReadOnly Property Count() As Integer
        Default ReadOnly Property Item(ByVal index As Object) As ISAFField
    End Interface

    Public Interface ISAFObject
        ReadOnly Property IsValid() As Boolean
        Function Execute(ByVal name As String, Optional ByRef params As ISAFParams = Nothing, Optional ByVal pID As Integer = 0) As Object
        ReadOnly Property SAFType() As String
        Function Init() As Boolean
        Function AddNew() As Boolean
        Function Update() As Boolean
        Function CancelUpdate() As Boolean
        Function Delete() As Boolean
        Function Move(ByVal off As Integer, Optional ByVal start As Object = Nothing) As Boolean
        Function FirstRec() As Boolean
        Function LastRec() As Boolean
        Function PrevRec() As Boolean
        Function NextRec() As Boolean
        ReadOnly Property Count() As Integer
        Function Requery(Optional ByVal memberQuery As Boolean = True, Optional ByVal deep As Boolean = False, Optional ByVal localQuery As Boolean = False) As Boolean
        Function Find(ByVal vFind As String, Optional ByVal direction As SAFFindDirectionEnum = 0) As Boolean
        Function ChangeStructure(ByVal newFields As ISAFFields) As Boolean
        ReadOnly Property LinkProperty() As ISAFProperty
        Function GetRows(Optional ByVal rows As Integer = -1, Optional ByVal start As Object = Nothing, Optional ByVal fields As Object = Nothing, Optional ByVal includeBookmarks As Boolean = True) As Object
        ReadOnly Property Fields() As ISAFFields
        Sub let_Field(ByVal pIndex As String, ByVal pValue As Object)
        Default Property Field(ByVal pIndex As String) As Object
        Property Order() As String
        Property Filter() As String
        Property Query() As String
        ReadOnly Property BOF() As Boolean
        ReadOnly Property EOF() As Boolean
        Property Bookmark() As Object
        Sub let_Attributes(ByVal pIndex As ISAFObjectAttributeEnum, ByVal pValue As Object)
        Property Attributes(ByVal index As ISAFObjectAttributeEnum) As Object
        Property Tag() As Object
        Property SAFConnect() As ISAFConnect
        Property Parent() As ISAFObject
    End Interface

    ' InitObject and ExecuteSQL bind pValues to the SQL's @p0, @p1, ... parameters.
    Public Interface ISAFServer
        Function InitObject(ByVal pName As String, Optional ByVal pOrder As String = "", Optional ByVal pFilter As String = "", Optional ByVal pFields As String = "", Optional ByVal pType As SAFRecordSetType = 0, Optional ByVal pValues As Object() = Nothing) As ISAFObject
        Function NewObject(ByVal pName As String) As ISAFObject
        Function newISAFParams() As ISAFParams
        Function Translate(ByVal pKey As String, Optional ByVal pLanguage As SAFLanguageEnum = 0, Optional ByVal pLanguage2 As SAFLanguageEnum = 0) As String
        ReadOnly Property Attributes(ByVal index As SAFServerAttributeEnum) As Object
        ReadOnly Property SAFConnect() As ISAFConnect
    End Interface

    Public Interface ISAFConnect
        ReadOnly Property Parent() As ISAFServer
        Function ExecuteSQL(ByVal pSQL As String, Optional ByVal pOptions As SQLExecuteEnum = 0, Optional ByVal pValues As Object() = Nothing) As Object
        Function GetISAFObjectImpl() As ISAFObject
        Function GetOption(ByVal pUserID As Integer, ByVal pSection As String, ByVal pName As String, Optional ByVal pDefault As Object = Nothing, Optional ByVal pRefresh As Boolean = False) As Object
        Function GetUserOption(ByVal pUserID As Integer, ByVal pSection As String, ByVal pName As String, Optional ByVal pDefault As Object = Nothing, Optional ByVal pRefresh As Boolean = False) As Object
        Sub SetUserOption(ByVal pUserID As Integer, ByVal pSection As String, ByVal pName As String, ByVal pValue As Object, Optional ByVal pRefresh As Boolean = False)
        ReadOnly Property UserID() As Integer
        Property Attributes(ByVal index As ISAFConnectAttributeEnum) As Object
        Sub WriteLog(ByVal pAction As LogActionEnum, ByVal pObjectType As String, ByVal pID As Object, ByVal pText As String, Optional ByVal pCode As Object = Nothing, Optional ByVal pUserID As Integer = 0)
        Function GetAudit(ByVal pUserID As Integer, ByVal pSection As String, ByVal pName As String, Optional ByVal pDefault As Integer = 0, Optional ByVal pMask As Integer = 0) As Integer
        Function Execute(ByVal pName As String, Optional ByRef pParams As ISAFParams = Nothing) As Object
    End Interface

    Public Interface ISAFCallback
        Function CallBack(ByVal callerID As Integer, ByVal sCommand As String, Optional ByVal sMessage As String = "", Optional ByVal vParam As Object = Nothing) As Object
        Function InputBox(ByVal callerID As Integer, ByRef Params As ISAFParams, Optional ByVal Buttons As SAFMsgBoxStyle = SAFMsgBoxStyle.MsgBoxOkCancel, Optional ByVal Title As String = "") As Boolean
        Function MsgBox(ByVal callerID As Integer, ByVal Prompt As String, Optional ByVal Buttons As SAFMsgBoxStyle = SAFMsgBoxStyle.MsgBoxOKOnly, Optional ByVal Title As String = "", Optional ByVal Helpfile As String = "", Optional ByVal Context As Integer = 0) As SAFMsgBoxResult
        Function Notify(ByVal LogMsgId As Integer, ByVal NotifyType As enuSAFNotifies, Optional ByVal NotifyText As String = "", Optional ByVal LogData As Object = Nothing) As Boolean
    End Interface

    Public Interface ISAFParserCallback
        Function Init(ByRef pParams As ISAFParams) As Boolean
        Function Evaluate(ByVal pExpression As String, Optional pCheckOnly As Boolean = False) As Object
        Function ComputeFunction(ByVal name As String, ByVal ParamArray paramValues() As String) As Object
    End Interface

End Namespace
