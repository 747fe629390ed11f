''' <summary>
''' Which rows a list keeps by their archived flag.
''' </summary>
Public Enum ActiveStatus
    Active
    Archived
    All
End Enum
