Imports Newtonsoft.Json
''' <summary>
''' The building's type. ObjectType is read from MO_Type_ID and not stored on its own.
''' </summary>
Partial Public Class Managed_Object
    Public Property MO_Type_ID As Integer
    Public Property MO_Type_Name As String
    ''' <summary>
    ''' Whether the building must elect a board (the readiness check then asks for the board
    ''' decision and the owner register update).
    ''' </summary>
    Public Property BoardRequired As Boolean
    ''' <summary>
    ''' MO_Type_ID 0 (a row without a type) and 1 read as a residential building, any other type
    ''' as a company or institution. Setting it writes MO_Type_ID.
    ''' </summary>
    <JsonIgnore>
    Public Property ObjectType As ObjectTypes
        Get
            Return If(MO_Type_ID = 0 OrElse MO_Type_ID = ObjectTypes.ResidentialBuilding, ObjectTypes.ResidentialBuilding, ObjectTypes.CompanyOrInstitution)
        End Get
        Set(value As ObjectTypes)
            MO_Type_ID = value
        End Set
    End Property
End Class
