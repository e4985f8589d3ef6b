''' <summary>
''' LicenseAlertMessage - What GetLicenseAlert tells the caller to show
''' </summary>
''' <remarks></remarks>
Public Class LicenseAlertMessage
    Public Property AlertMessage As String
    Public Property AlertType As LicenseAlertType
End Class

Public Enum LicenseAlertType
    ' No alert: the licence and the module are in order.
    None = 0
    IgnorableWarning
    StaticError
    ForceLogout
End Enum
