''' <summary>
''' Kind of a managed object. The numbers are the mo_type_id values, which the module view folds
''' the same way: type 1 is a residential building and every other type a company or institution.
''' </summary>
Public Enum ObjectTypes
    ResidentialBuilding = 1
    CompanyOrInstitution = 2
End Enum
