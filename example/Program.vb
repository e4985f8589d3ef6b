''' <summary>
''' Example - Creates a licence for this server, reads it back and prints the alert for each
''' module code given on the command line
''' </summary>
Module Program

    Sub Main(ByVal args As String())
        Dim _AppSecurity As New AppSecurity
        Dim strServerUID As String = _AppSecurity.GetServerUID()
        Console.WriteLine("Server UID: " & strServerUID)

        ' The licence runs one year from today and warns from ten days before its end.
        ' AlertForEachState shows that [NoOfDays] in a message is replaced by the day count, as in
        ' "Licence ends in 5 days".
        Dim _LicenseInfo As New LicenseInfo With {.CompanyName = "Example Clinic", .IssueDate = DateTime.Today, .ExpiryDate = DateTime.Today.AddYears(1), .LicenseMode = 1, .UserCount = 25, .NoOfLicensedClinics = 2, .WarningPriorDays = 10, .WarningMessage = "Licence ends in [NoOfDays] days"}
        ' Five days is inside the licence's ten-day warning window, so BILLING should print as
        ' nearing expiry and not expired, going by the ExpiryEdges cases.
        _LicenseInfo.LicensedModules.Add(New LicensedModule With {.ModuleCode = "BILLING", .ExpiryDate = DateTime.Today.AddDays(5), .WarningMessage = "Billing ends in [NoOfDays] days"})
        ' PHARMACY's printed expiry and day count are the licence's, 365 or 366 days from today.
        _LicenseInfo.LicensedModules.Add(New LicensedModule With {.ModuleCode = "PHARMACY"})
        ' The vendor's call: it takes the creation key that the library holds.
        Dim strLicenseData As String = _AppSecurity.CreateLicense(_LicenseInfo, strServerUID, "<LICENSE_CREATION_KEY>")

        ' The licence is read back with the UID it was created for. With any other UID
        ' GetLicenseInfo returns Nothing.
        Dim _ReadBack As LicenseInfo = _AppSecurity.GetLicenseInfo(strLicenseData, strServerUID)
        ' DaysToExpire is not set above; it is computed when the licence is read.
        Console.WriteLine("Licence: {0}, issued {1:d}, expires {2:d} ({3} days), mode {4}, {5} users, {6} clinics, {7}", _ReadBack.CompanyName, _ReadBack.IssueDate, _ReadBack.ExpiryDate, _ReadBack.DaysToExpire, _ReadBack.LicenseMode, _ReadBack.UserCount, _ReadBack.NoOfLicensedClinics, _ReadBack.LicenseType)
        For Each _LicensedModule As LicensedModule In _ReadBack.LicensedModules
            Console.WriteLine("Module {0}: expires {1:d} ({2} days), nearing expiry {3}, expired {4}", _LicensedModule.ModuleCode, _LicensedModule.ExpiryDate, _LicensedModule.DaysToExpire, _LicensedModule.NearingExpiry, _LicensedModule.Expired)
        Next

        ' Each argument is taken as a module code. A code the licence does not list still gets an
        ' alert: StaticError with the licence's expired message.
        For Each strModuleCode As String In args
            Dim _Alert As LicenseAlertMessage = _AppSecurity.GetLicenseAlert(strModuleCode, strLicenseData, strServerUID)
            Console.WriteLine("Alert for {0}: {1} {2}", strModuleCode, _Alert.AlertType, _Alert.AlertMessage)
        Next
    End Sub

End Module
