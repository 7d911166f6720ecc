''' <summary>
''' servizio is 0 and therefore the default value.
''' </summary>
Public Enum PauseMinServiceMode
    'Indica a quale serie di minuti di servizio fare riferimento
    servizio
    ordinario
    straordinario
End Enum
