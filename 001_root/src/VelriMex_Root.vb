' A User_Connection subclass that adds a Clients collection property.
Imports System.Net.Sockets
Imports Newtonsoft.Json
Public Class VelriMex_Root
    Inherits User_Connection
    Public Property Clients As Clients
End Class
