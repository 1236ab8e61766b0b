Namespace BlackLightning.PluginLib.Modules
    ''' <summary>
    ''' Represents a priority given to a packet handler for purposes of determining its
    ''' position in the packet chain.  Packet handlers with a "lower" priority precede
    ''' those with a "higher" priority.
    ''' </summary>
    Public Enum Priority
        ''' <summary>
        ''' Indicates that the packet handler should get the first crack at packets,
        ''' preceding all other handlers.  Note the word "should": BlackLightning is only
        ''' guaranteed to support only one such handler at a time; additional handlers with
        ''' this priority may or may not be inserted at the beginning of the chain.
        ''' Chose 'First' only if it is absolutely critical that your plugin go first;
        ''' otherwise, choose an earlier priority.
        ''' </summary>
        First
        ''' <summary>
        ''' Indicates that the packet handler should go before most other handlers except
        ''' those that require First and those that don't care (Normal).
        ''' </summary>
        Earlier
        ''' <summary>
        ''' Indicates that the packet handler should go before those that don't care
        ''' (Normal) as well as those that require Late or Later packets.
        ''' </summary>
        Early
        ''' <summary>
        ''' Indicates that the packet handler doesn't care when it's run, but may (to a
        ''' very slight degree) perform better if it's at the beginning of the chain.
        ''' </summary>
        Normal
        ''' <summary>
        ''' Indicates that the packet handler doesn't care when it's run, but may (to a
        ''' very slight degree) perform better if it's at the end of the chain.
        ''' </summary>
        Late
        ''' <summary>
        ''' Indicates that the packet handler should go after those handlers that require
        ''' Normal packets, yet before those that don't care or require Later or Last.
        ''' </summary>
        Later
        ''' <summary>
        ''' Indicates that the packet handler should get the last crack at packets,
        ''' following all other handlers.  Note the word "should": BlackLightning is only
        ''' guaranteed to support only one such handler at a time; additional handlers with
        ''' this priority may or may not be inserted at the end of the chain.  Chose 'Last'
        ''' only if it is absolutely critical that your plugin go last; otherwise, choose
        ''' a later priority.
        ''' </summary>
        Last
    End Enum
End Namespace
