Namespace BlackLightning
    ''' <summary>
    ''' Thrown when a plugin, module or login client cannot be loaded. It is serializable, so it
    ''' can cross from a plugin's AppDomain to the program.
    ''' </summary>
    <Serializable()> _
    Friend Class LoadException
        Inherits Exception

        Public Sub New(ByVal Message As String)
            MyBase.New(Message)
        End Sub

        Public Sub New(ByVal Message As String, ByVal InnerException As Exception)
            MyBase.New(Message, InnerException)
        End Sub

        Protected Sub New(ByVal Info As Runtime.Serialization.SerializationInfo, ByVal Context As Runtime.Serialization.StreamingContext)
            MyBase.New(Info, Context)
        End Sub
    End Class
End Namespace
