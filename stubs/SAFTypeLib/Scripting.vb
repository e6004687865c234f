' Stand-in for the Scripting runtime's Dictionary (scrrun): a keyed store whose keys compare
' without regard to case, with the members the wages module calls.
Namespace Scripting
    Public Class Dictionary
        Private ReadOnly mItems As New System.Collections.Generic.Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)

        Public Function Exists(ByVal key As Object) As Boolean
            Return mItems.ContainsKey(CStr(key))
        End Function

        Default Public ReadOnly Property Item(ByVal key As Object) As Object
            Get
                Dim value As Object = Nothing
                mItems.TryGetValue(CStr(key), value)
                Return value
            End Get
        End Property

        Public Sub Add(ByVal key As Object, ByVal value As Object)
            mItems.Add(CStr(key), value)
        End Sub

        Public Sub RemoveAll()
            mItems.Clear()
        End Sub
    End Class
End Namespace
