''' <summary>
''' The kind of an incoming document.
''' </summary>
Public Enum DocumentType
    Incoming = 0
End Enum
