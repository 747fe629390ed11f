''' <summary>
''' How a company was opened. An internal company lives in its accountant's database and keeps
''' its settings there.
''' </summary>
Public Class Login_Info
    Public Property XX As Company
    Public Property IsInternal As Boolean
End Class
