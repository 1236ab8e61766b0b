Namespace My
    ''' <summary>My.Resources reaches the resources of Properties/Resources.vb.</summary>
    Friend Class Resources
        Inherits Global.BlackLightning.Properties.Resources
    End Class
End Namespace
