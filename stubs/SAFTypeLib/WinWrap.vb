' Stand-in for the WinWrap Basic script engine's BasicNoUIObj (an outside engine that is not
' rebuilt here): the members the wages module calls. Issue work fills in the evaluation.
Namespace WinWrap.Basic
    Public Class BasicError
        Public Property Line As Integer
        Public Property Offset As Integer
        Public Property Text As String = ""
    End Class

    Public Class BasicNoUIObj
        Public Event DoEvents()
        Public Property Secret As Guid
        Public Property EventMode As Boolean
        Public Property Code As String = ""
        Public Property Run As Boolean
        Public ReadOnly Property [Error] As New BasicError

        Public Sub Initialize()
        End Sub
        Public Sub Shutdown()
        End Sub
        Public Sub Disconnect()
        End Sub
        Public Sub AddExtension(ByVal pName As String, Optional ByVal pObject As Object = Nothing)
        End Sub
        Public Function SyntaxCheck() As Boolean
            Return True
        End Function
        Public Function Evaluate(ByVal pExpression As String) As Object
            Return Nothing
        End Function
    End Class

    Public Module Util
        Public Sub DoEvents()
        End Sub
    End Module
End Namespace
