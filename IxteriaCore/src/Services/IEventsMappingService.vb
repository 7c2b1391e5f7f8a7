Imports Ixteria.Foundation.Messaging

Namespace Services

    ''' <summary>
    ''' Gives access to the running XNA game, its graphics device manager, and a table of message
    ''' types keyed by name.
    ''' </summary>
    Public Interface IEventsMappingService
        Property MessageHandlers As Dictionary(Of String, MessageType)
        ReadOnly Property Game As Microsoft.Xna.Framework.Game
        ReadOnly Property Graphics As Microsoft.Xna.Framework.GraphicsDeviceManager
    End Interface

End Namespace
