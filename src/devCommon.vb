''' <summary>
''' Shared state of the plug-in's own dialogs.
''' </summary>
Module devCommon
    ''' <summary>The configuration the configure dialog edits: set before it opens, read after it closes.</summary>
    Friend ConfigTemp As dbPacket = Nothing
End Module
