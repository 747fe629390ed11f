Imports Newtonsoft.Json
''' <summary>
''' One row of the residents table. JSON keys are the snake_case column names (house_number,
''' m2_price, …), which Newtonsoft matches to these names ignoring case. HouseNumber, M2Price and
''' Phone_Number are second names some callers use; they read and write the same values and are
''' not serialized.
''' </summary>
Public Class Resident
    Public Property ID As Integer
    ''' <summary>
    ''' ID of the building the resident belongs to. A NULL object_id is skipped on read and
    ''' stays 0.
    ''' </summary>
    <JsonProperty(NullValueHandling:=NullValueHandling.Ignore)>
    Public Property Object_ID As Integer
    Public Property Name As String
    Public Property Surname As String
    ''' <summary>
    ''' ЕМБГ.
    ''' </summary>
    Public Property PID As String
    Public Property House_Number As String
    Public Property Phone As String
    Public Property Address As String
    ''' <summary>
    ''' Area in m².
    ''' </summary>
    Public Property M2 As Decimal?
    ''' <summary>
    ''' Reserve-fund price per m²; the monthly charge is M2 times this, rounded to cents.
    ''' </summary>
    Public Property M2_Price As Decimal?
    ''' <summary>
    ''' Read from 0/1, true/false or text; NULL reads as False.
    ''' </summary>
    <JsonConverter(GetType(BooleanJsonConverter))>
    Public Property Archived As Boolean
    ''' <summary>
    ''' Set by Residents.Read to the list's building, not taken from Object_ID.
    ''' </summary>
    <JsonIgnore>
    Public Property Parent_Object As Managed_Object

    ''' <summary>
    ''' Name and surname with one space, trimmed, so a missing part leaves no stray space.
    ''' </summary>
    <JsonIgnore>
    Public ReadOnly Property Display_Name As String
        Get
            Return (Name & " " & Surname).Trim()
        End Get
    End Property

    <JsonIgnore>
    Public Property HouseNumber As String
        Get
            Return House_Number
        End Get
        Set(value As String)
            House_Number = value
        End Set
    End Property

    <JsonIgnore>
    Public Property M2Price As Decimal?
        Get
            Return M2_Price
        End Get
        Set(value As Decimal?)
            M2_Price = value
        End Set
    End Property

    <JsonIgnore>
    Public Property Phone_Number As String
        Get
            Return Phone
        End Get
        Set(value As String)
            Phone = value
        End Set
    End Property
End Class
