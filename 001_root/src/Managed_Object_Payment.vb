' Holds one payment row from managed_object_payments and resolves its building and resident names
' on demand. Managed_Object_Payments.Read creates these objects and sets Parent_Connection, which
' both lookups need. Each lookup reads that connection's shared ManagedObjects or Residents
' collection without forcing a reload, then caches the match for this payment. If no row matches,
' the cache stays Nothing, so the search repeats on the next access and the name properties fall
' back to the numeric ID.
Imports Newtonsoft.Json
Public Class Managed_Object_Payment
    Public Parent_Connection As User_Connection
    Sub New()
    End Sub

    Public Property ID As Integer
    Public Property UID As Integer
    Public Property [Date] As Date
    Public Property Object_ID As Integer
    Public Property Invoice_Number As Integer
    Public Property Resident_ID As Integer
    ''' <summary>
    ''' Nullable, unlike Bank_Statement_Date, so a payment with no bank statement can still carry a
    ''' non-null date.
    ''' </summary>
    Public Property Bank_Statement_ID As Integer?
    Public Property Bank_Statement_Date As Date
    Public Property Amount As Decimal
    Public Property Fund_Amount As Decimal
    Public Property Systime As Date

#Region "References"
    ''' <summary>
    ''' Backing cache for Managed_Object; it keeps a reference to the instance from the list at the
    ''' time of lookup, so a later reload of that list does not refresh it.
    ''' </summary>
    Dim _Managed_Object As Managed_Object
    ReadOnly Property Managed_Object As Managed_Object
        Get
            If _Managed_Object Is Nothing Then
                'Import ManagedObjects if they were not imported
                If Parent_Connection.ManagedObjects Is Nothing Then Parent_Connection.ManagedObjects = New Managed_Objects(Parent_Connection)
                ' Read(False) returns at once when the collection has already loaded, so only the
                ' first lookup on a connection hits the server.
                Parent_Connection.ManagedObjects.Read(False)
                _Managed_Object = Parent_Connection.ManagedObjects.List.Find(Function(x) x.ID = Object_ID)
            End If
            Return _Managed_Object
        End Get
    End Property
    ReadOnly Property Object_Name As String
        Get
            ' If the building is not found, the ID is shown instead.
            If Managed_Object Is Nothing Then Return Object_ID.ToString()
            Return Managed_Object.Name
        End Get
    End Property

    Dim _Resident As Resident
    ReadOnly Property Resident As Resident
        Get
            If _Resident Is Nothing Then
                'Import Residents if they were not imported
                If Parent_Connection.Residents Is Nothing Then Parent_Connection.Residents = New Residents(Parent_Connection, Nothing)
                Parent_Connection.Residents.Read(False)
                _Resident = Parent_Connection.Residents.List.Find(Function(x) x.ID = Resident_ID)
            End If
            Return _Resident
        End Get
    End Property
    ReadOnly Property Resident_Name As String
        Get
            Dim Name As String
            If Resident Is Nothing Then
                Name = Resident_ID.ToString()
            Else
                ' Trim drops the joining space when one part is empty, so a resident with no
                ' surname shows just the first name; & also treats a Nothing part as an empty
                ' string.
                Name = (Resident.Name & " " & Resident.Surname).Trim()
            End If
            Return Name
        End Get
    End Property
#End Region
End Class
