' Part of the SAF server stand-in: the params object, the field list and fields that the
' generic data object builds from a class's InitFields.
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib

Namespace Mellaria.SAF.Server

    Public Class SAFParams
        Implements ISAFParams
        Private ReadOnly mChildren As New List(Of KeyValuePair(Of String, ISAFParams))

        Public Property Value As Object Implements ISAFParams.Value

        Private Function Find(ByVal name As String) As Integer
            Return mChildren.FindIndex(Function(c) String.Equals(c.Key, name, StringComparison.OrdinalIgnoreCase))
        End Function

        Public Function Exists(ByVal name As String) As Boolean Implements ISAFParams.Exists
            Return Find(name) >= 0
        End Function

        Public Function Item(ByVal name As String) As ISAFParams Implements ISAFParams.Item
            Dim i As Integer = Find(name)
            Return If(i < 0, Nothing, mChildren(i).Value)
        End Function

        Public Function Add(ByVal name As String) As ISAFParams Implements ISAFParams.Add
            Dim lChild As New SAFParams
            mChildren.Add(New KeyValuePair(Of String, ISAFParams)(name, lChild))
            Return lChild
        End Function

        Public Sub Remove(ByVal name As String) Implements ISAFParams.Remove
            Dim i As Integer = Find(name)
            If i >= 0 Then mChildren.RemoveAt(i)
        End Sub

        Public ReadOnly Property Names As String() Implements ISAFParams.Names
            Get
                Return mChildren.ConvertAll(Function(c) c.Key).ToArray()
            End Get
        End Property

        Public Property ParamsValue(ByVal ParamArray pPath() As Object) As Object Implements ISAFParams.ParamsValue
            Get
                Return ServFunctions.SAFServFunctions.ParamsValue(Me, pPath)
            End Get
            Set(ByVal value As Object)
                ServFunctions.SAFServFunctions.ParamsValue(Me, pPath) = value
            End Set
        End Property
    End Class

    Public Class SAFProperty
        Implements ISAFProperty
        Public Property Name As String = "" Implements ISAFProperty.Name
        Public Property Value As Object Implements ISAFProperty.Value
    End Class

    Public Class SAFField
        Implements ISAFField
        Private ReadOnly mAttributes As New Dictionary(Of Integer, Object)

        Public Property Name As String = "" Implements ISAFField.Name
        Public Property FType As SAFDataType Implements ISAFField.FType
        Public Property Size As Integer Implements ISAFField.Size
        Public Property IndexType As IndexTypeEnum Implements ISAFField.IndexType
        Public Property LinkObject As String = "" Implements ISAFField.LinkObject
        Public Property LinkAttributes As LinkAttributeEnum Implements ISAFField.LinkAttributes
        Public Property LinkQuery As String = "" Implements ISAFField.LinkQuery
        Public ReadOnly Property LinkProperty As ISAFProperty = New SAFProperty Implements ISAFField.LinkProperty
        Public Property DefaultValue As Object Implements ISAFField.DefaultValue

        Public Property Attributes(ByVal index As ISAFFieldAttributeEnum) As Object Implements ISAFFieldAttributes.Attributes
            Get
                Dim lValue As Object = Nothing
                mAttributes.TryGetValue(index, lValue)
                Return If(lValue, False)
            End Get
            Set(ByVal value As Object)
                mAttributes(index) = value
            End Set
        End Property

        Public Sub SetAttributes(ByVal index As ISAFFieldAttributeEnum, ByVal value As Object) Implements ISAFField.set_Attributes
            mAttributes(index) = value
        End Sub

        Public Function Has(ByVal index As Integer) As Boolean
            Return mAttributes.ContainsKey(index) AndAlso CBool(mAttributes(index))
        End Function

        ''' <summary>A link to other records, not a column.</summary>
        Public ReadOnly Property IsLink As Boolean
            Get
                Return LinkObject <> "" OrElse CInt(FType) = 1000
            End Get
        End Property
    End Class

    Public Class SAFFields
        Implements ISAFFields
        Friend ReadOnly List As New List(Of SAFField)

        Public Function newField() As ISAFField Implements ISAFFields.newField
            Return New SAFField
        End Function

        Public Sub Add(ByVal field As ISAFField) Implements ISAFFields.Add
            List.Add(CType(field, SAFField))
        End Sub

        Public Sub Clear() Implements ISAFFields.Clear
            List.Clear()
        End Sub

        Public Function Find(ByVal name As String) As SAFField
            Return List.Find(Function(f) String.Equals(f.Name, name, StringComparison.OrdinalIgnoreCase))
        End Function

        Public Function Exists(ByVal name As String) As Boolean Implements ISAFFields.Exists
            Return Find(name) IsNot Nothing
        End Function

        Public ReadOnly Property Count As Integer Implements ISAFFields.Count
            Get
                Return List.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal index As Object) As ISAFField Implements ISAFFields.Item
            Get
                If TypeOf index Is String Then Return Find(CStr(index))
                Return List(CInt(index))
            End Get
        End Property

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return List.GetEnumerator()
        End Function
    End Class

End Namespace
