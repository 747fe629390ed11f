Imports Newtonsoft.Json

''' <summary>
''' One row of a warrant items table. XX and Konto are set after loading: the company and the plan
''' account that Account_X names.
''' </summary>
Public Class Warrant_Item
    <JsonIgnore>
    Public Property XX As Company
    Public Property Account_X As String
    <JsonIgnore>
    Public Property Konto As Accountant_Plan_Account
End Class
