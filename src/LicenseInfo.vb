''' <summary>
''' LicenseInfo - What a licence holds, written by CreateLicense and read by GetLicenseInfo
''' </summary>
''' <remarks></remarks>
Public Class LicenseInfo
    Public Property CompanyName As String
    Public Property IssueDate As Date
    Public Property ExpiryDate As Date
    Public Property LicenseMode As Integer
    Public Property UserCount As Integer
    Public Property NoOfLicensedClinics As Integer
    Public Property WarningMessage As String
    Public Property ExpiredMessage As String
    Public Property LicensedModules As New List(Of LicensedModule)
    Public Property BlockAfterExpiry As Boolean
    Public Property WarningPriorDays As Integer
    Public Property LicenseType As LicenseType
    Public Property Expired As Boolean
    Public Property NearingExpiry As Boolean
    Public Property DaysToExpire As Integer
End Class

''' <summary>
''' LicensedModule - One module of a licence. With no ExpiryDate of its own it takes the licence's.
''' </summary>
Public Class LicensedModule
    Public Property ModuleCode As String
    Public Property ExpiryDate As Date
    Public Property WarningMessage As String
    Public Property ExpiredMessage As String
    Public Property BlockAfterExpiry As Boolean
    Public Property Expired As Boolean
    Public Property NearingExpiry As Boolean
    Public Property DaysToExpire As Integer
End Class

Public Enum LicenseType
    Enterprise
End Enum
