Imports Ixteria.Foundation.Messaging

Namespace Services

    Public Interface IEventsMappingService
        Property MessageHandlers As Dictionary(Of String, MessageType)
    End Interface

End Namespace
