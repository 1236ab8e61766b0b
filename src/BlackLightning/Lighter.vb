Namespace BlackLightning
    ''' <summary>
    ''' Stand-in for the type that Main creates before the application runs. Nothing in the
    ''' program tells what it holds, so it holds nothing.
    ''' </summary>
    Friend Class Lighter
        Public Sub New(ByVal Ir As Object, ByVal Iq As Object, ByVal Name As String)
        End Sub
    End Class

    ''' <summary>
    ''' Stand-in for the values that Main hands to Lighter.
    ''' </summary>
    Friend Class Saxt
        Public Shared ReadOnly Ir As Object = Nothing
        Public Shared ReadOnly Iq As Object = Nothing
    End Class
End Namespace
