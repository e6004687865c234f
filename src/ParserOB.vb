' Stores a label, a value of any type and an integer counter as one record; each property reads
' and writes its own backing field with no checks or side effects.
Option Compare Text

Friend Class ParserOB

    Private mLabel As String
    Private mValue As Object
    ''' <summary>
    ''' Starts at zero until Counter is set.
    ''' </summary>
    Private mCounter As Integer

    Friend Property Label() As String
        Get
            Label = mLabel
        End Get
        Set(ByVal value As String)
            mLabel = value
        End Set
    End Property

    Friend Property Value() As Object
        Get
            Value = mValue
        End Get
        Set(ByVal value As Object)
            mValue = value
        End Set
    End Property

    Friend Property Counter() As Integer
        Get
            Counter = mCounter
        End Get
        Set(ByVal value As Integer)
            mCounter = value
        End Set
    End Property
End Class
