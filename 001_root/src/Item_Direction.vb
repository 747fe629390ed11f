''' <summary>
''' Which way a document moves goods: In for incoming (purchase) documents, Out for sales and
''' outgoing invoices.
''' </summary>
Public Enum Item_Direction
    [In]
    Out
End Enum
