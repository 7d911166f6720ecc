''' <summary>
''' Languages the application can be set to, English and Italian.
''' </summary>
Public Enum Langs
    English
    Italiano
End Enum
