''' <summary>
''' Data-in for FOREX doc doall calculation.
''' </summary>
Public Class Forex_Calculation_Data_In

    Public Property Database As String
    Public Property Dry_Run As Boolean
    ''' <summary>
    ''' Starts empty, so an omitted list yields an empty batch.
    ''' </summary>
    Public Property List As New List(Of Forex_Calculation_Document_Data_In)

End Class
