''' <summary>
''' A book transfer, sent as JSON in the transfer_data field of register_book_transfer.php.
''' </summary>
Public Class Book_Transfer
End Class
