''' <summary>
''' CreateLicense, GetLicenseInfo and GetLicenseAlert as their callers use them
''' </summary>
Public Class LicenseTests

    ''' <summary>
    ''' Has the same shape as GetServerUID's output, eight groups of four hex digits.
    ''' LicenceOpensOnlyWithItsOwnUID changes its first group to get a UID that must not open the
    ''' licence.
    ''' </summary>
    Private Const ServerUID As String = "0111-1545-0270-4B13-6CAB-28AA-33DF-FCE2"
    Private Const CreationKey As String = "<LICENSE_CREATION_KEY>"
    ''' <summary>
    ''' xUnit builds a new instance of the class for each test, so each test gets its own
    ''' AppSecurity.
    ''' </summary>
    Private _AppSecurity As New AppSecurity

    Private Function NewLicense(ByVal intExpiryDays As Integer, ByVal ParamArray _Modules() As LicensedModule) As LicenseInfo
        ' Issued 30 days ago, ending intExpiryDays from today, and warning 10 days ahead. It has
        ' messages of its own, so alerts can be matched by their text. Modules are added in the
        ' order given.
        Dim _LicenseInfo As New LicenseInfo With {.CompanyName = "Clinic", .IssueDate = DateTime.Today.AddDays(-30), .ExpiryDate = DateTime.Today.AddDays(intExpiryDays), .WarningPriorDays = 10, .WarningMessage = "Licence ends in [NoOfDays] days", .ExpiredMessage = "Licence expired"}
        _LicenseInfo.LicensedModules.AddRange(_Modules)
        Return _LicenseInfo
    End Function

    Private Function NewModule(ByVal strModuleCode As String, ByVal intExpiryDays As Integer) As LicensedModule
        ' The code is part of both message texts, so an assertion can tell which module's message
        ' an alert used.
        Return New LicensedModule With {.ModuleCode = strModuleCode, .ExpiryDate = DateTime.Today.AddDays(intExpiryDays), .WarningMessage = strModuleCode & " ends in [NoOfDays] days", .ExpiredMessage = strModuleCode & " expired"}
    End Function

    Private Function ReadBack(ByVal _LicenseInfo As LicenseInfo) As LicenseInfo
        ' A round trip with the right key and the same UID. Expired, NearingExpiry and
        ' DaysToExpire on the result are the ones computed by the read.
        Return _AppSecurity.GetLicenseInfo(_AppSecurity.CreateLicense(_LicenseInfo, ServerUID, CreationKey), ServerUID)
    End Function

    <Fact>
    Public Sub AnotherCreationKeyIsRefused()
        ' With a wrong key CreateLicense returns an empty string and writes its refusal as the
        ' last line of Security.log.
        Assert.Equal("", _AppSecurity.CreateLicense(NewLicense(100), ServerUID, "another key"))
        Assert.EndsWith("Security : CreateLicense Not Allowed", IO.File.ReadAllLines(IO.Path.Combine(AppContext.BaseDirectory, "Security.log")).Last())
    End Sub

    <Fact>
    Public Sub EveryFieldAndModuleSurvivesCreateThenRead()
        ' BILLING has a date of its own; LAB has none, so LAB takes the defaulting path. Only
        ' BILLING's BlockAfterExpiry is set, so each module's flag is checked apart from the
        ' licence's.
        Dim _LicenseInfo As LicenseInfo = NewLicense(200, NewModule("BILLING", 100), New LicensedModule With {.ModuleCode = "LAB"})
        _LicenseInfo.LicenseMode = 2
        _LicenseInfo.UserCount = 25
        _LicenseInfo.NoOfLicensedClinics = 3
        _LicenseInfo.WarningPriorDays = 15
        _LicenseInfo.LicensedModules(0).BlockAfterExpiry = True

        Dim _ReadBack As LicenseInfo = ReadBack(_LicenseInfo)
        Assert.Equal("Clinic", _ReadBack.CompanyName)
        Assert.Equal(DateTime.Today.AddDays(-30), _ReadBack.IssueDate)
        Assert.Equal(DateTime.Today.AddDays(200), _ReadBack.ExpiryDate)
        Assert.Equal(200, _ReadBack.DaysToExpire)
        Assert.Equal(2, _ReadBack.LicenseMode)
        Assert.Equal(25, _ReadBack.UserCount)
        Assert.Equal(3, _ReadBack.NoOfLicensedClinics)
        Assert.Equal("Licence ends in [NoOfDays] days", _ReadBack.WarningMessage)
        Assert.Equal("Licence expired", _ReadBack.ExpiredMessage)
        Assert.False(_ReadBack.BlockAfterExpiry)
        Assert.Equal(15, _ReadBack.WarningPriorDays)
        ' Enterprise is the enum's only member and also its default value, so this holds whether
        ' or not the field is stored.
        Assert.Equal(LicenseType.Enterprise, _ReadBack.LicenseType)
        ' Modules come back in the order they were added.
        Assert.Equal({"BILLING", "LAB"}, _ReadBack.LicensedModules.Select(Function(m) m.ModuleCode))
        Dim _Billing As LicensedModule = _ReadBack.LicensedModules(0)
        Assert.Equal(DateTime.Today.AddDays(100), _Billing.ExpiryDate)
        Assert.Equal(100, _Billing.DaysToExpire)
        Assert.Equal("BILLING ends in [NoOfDays] days", _Billing.WarningMessage)
        Assert.Equal("BILLING expired", _Billing.ExpiredMessage)
        Assert.True(_Billing.BlockAfterExpiry)
        ' LAB's flag stays False because the licence's is False too. LicenceBlockForcesEveryModule
        ' covers the other case.
        Assert.False(_ReadBack.LicensedModules(1).BlockAfterExpiry)
    End Sub

    <Fact>
    Public Sub LicenceOpensOnlyWithItsOwnUID()
        Dim strLicenseData As String = _AppSecurity.CreateLicense(NewLicense(100), ServerUID, CreationKey)
        Assert.NotNull(_AppSecurity.GetLicenseInfo(strLicenseData, ServerUID))
        ' Changing one group of the UID is enough to make the read return Nothing. Text that is
        ' not a licence also returns Nothing rather than throwing.
        Assert.Null(_AppSecurity.GetLicenseInfo(strLicenseData, ServerUID.Replace("0111", "0112")))
        Assert.Null(_AppSecurity.GetLicenseInfo("this is no licence", ServerUID))
    End Sub

    ' The expiry day itself is still valid, the warning starts WarningPriorDays before it and
    ' Expired the day after; for the licence and for a module with a date of its own alike.
    <Theory>
    <InlineData(-1, True, False)>
    <InlineData(0, False, True)>
    <InlineData(10, False, True)>
    <InlineData(11, False, False)>
    Public Sub ExpiryEdges(ByVal intDays As Integer, ByVal blnExpired As Boolean, ByVal blnNearingExpiry As Boolean)
        Dim _Licence As LicenseInfo = ReadBack(NewLicense(intDays))
        ' Comparing arrays checks all three values in one assertion. For example, 0 days gives
        ' Expired False, NearingExpiry True and DaysToExpire 0.
        Assert.Equal({blnExpired, blnNearingExpiry, intDays}, {_Licence.Expired, _Licence.NearingExpiry, _Licence.DaysToExpire})
        ' The licence itself has 100 days left, so only the module's own date can make it expired
        ' or near expiry.
        Dim _Module As LicensedModule = ReadBack(NewLicense(100, NewModule("LAB", intDays))).LicensedModules(0)
        Assert.Equal({blnExpired, blnNearingExpiry, intDays}, {_Module.Expired, _Module.NearingExpiry, _Module.DaysToExpire})
    End Sub

    <Fact>
    Public Sub ModuleWithoutDateTakesLicenceStateAndDefaultMessages()
        ' The licence expired 3 days ago and both its messages are cleared, so the read has to
        ' supply default messages.
        Dim _LicenseInfo As LicenseInfo = NewLicense(-3, New LicensedModule With {.ModuleCode = "LAB"})
        _LicenseInfo.WarningMessage = ""
        _LicenseInfo.ExpiredMessage = ""
        Dim _ReadBack As LicenseInfo = ReadBack(_LicenseInfo)
        Dim _Module As LicensedModule = _ReadBack.LicensedModules(0)
        ' LAB has no date, so it takes the licence's expiry date and with it Expired True and -3
        ' days.
        Assert.Equal(_ReadBack.ExpiryDate, _Module.ExpiryDate)
        Assert.True(_Module.Expired)
        Assert.Equal(-3, _Module.DaysToExpire)
        Assert.Equal(_AppSecurity.GetLicenseExpiredMessage(), _ReadBack.ExpiredMessage)
        Assert.Equal(_AppSecurity.GetLicenseExpiredMessage(), _Module.ExpiredMessage)
        ' The default warning text is built even for an expired licence, and it carries the
        ' negative day count.
        Assert.Equal(_AppSecurity.GetLicenseExpiryWarningMessage(-3), _Module.WarningMessage)
        Assert.Contains("expiring in -3 days", _ReadBack.WarningMessage)
    End Sub

    <Fact>
    Public Sub LicenceBlockForcesEveryModule()
        Dim _LicenseInfo As LicenseInfo = NewLicense(100, NewModule("LAB", 100))
        _LicenseInfo.BlockAfterExpiry = True
        ' The licence's block is passed to a module whose own flag is False.
        Assert.True(ReadBack(_LicenseInfo).LicensedModules(0).BlockAfterExpiry)
    End Sub

    Private Function GetAlert(ByVal strModuleCode As String, ByVal _LicenseInfo As LicenseInfo) As LicenseAlertMessage
        ' A new licence is created on each call, so a change made to _LicenseInfo between calls,
        ' as at 342, takes effect.
        Return _AppSecurity.GetLicenseAlert(strModuleCode, _AppSecurity.CreateLicense(_LicenseInfo, ServerUID, CreationKey), ServerUID)
    End Function

    <Fact>
    Public Sub NoAlertWhenLicenceAndModuleAreInOrder()
        Dim _Alert As LicenseAlertMessage = GetAlert("LAB", NewLicense(100, NewModule("LAB", 100)))
        Assert.Equal(LicenseAlertType.None, _Alert.AlertType)
        ' With no alert the message is left as Nothing, not as an empty string.
        Assert.Null(_Alert.AlertMessage)
    End Sub

    <Fact>
    Public Sub AlertForEachState()
        Dim _Blocked As LicensedModule = NewModule("BLOCKED", -1)
        _Blocked.BlockAfterExpiry = True
        ' The licence ends in 5 days, inside its 10-day window. LAB is in order, so it gets the
        ' licence's warning. SOON's own warning at 3 days wins over the licence's. OLD has
        ' expired, so it gets a StaticError. BLOCKED has expired and also blocks, so it gets
        ' ForceLogout. MISSING is not in the licence, so it gets the licence's expired message
        ' even though the licence has not expired.
        Dim _LicenseInfo As LicenseInfo = NewLicense(5, NewModule("LAB", 100), NewModule("SOON", 3), NewModule("OLD", -1), _Blocked)

        Dim _Alert As LicenseAlertMessage = GetAlert("LAB", _LicenseInfo)
        Assert.Equal({LicenseAlertType.IgnorableWarning, "Licence ends in 5 days"}, {_Alert.AlertType, _Alert.AlertMessage})
        _Alert = GetAlert("SOON", _LicenseInfo)
        Assert.Equal({LicenseAlertType.IgnorableWarning, "SOON ends in 3 days"}, {_Alert.AlertType, _Alert.AlertMessage})
        _Alert = GetAlert("OLD", _LicenseInfo)
        Assert.Equal({LicenseAlertType.StaticError, "OLD expired"}, {_Alert.AlertType, _Alert.AlertMessage})
        _Alert = GetAlert("BLOCKED", _LicenseInfo)
        Assert.Equal({LicenseAlertType.ForceLogout, "BLOCKED expired"}, {_Alert.AlertType, _Alert.AlertMessage})
        _Alert = GetAlert("MISSING", _LicenseInfo)
        Assert.Equal({LicenseAlertType.StaticError, "Licence expired"}, {_Alert.AlertType, _Alert.AlertMessage})
    End Sub

    <Fact>
    Public Sub ExpiredLicenceAlertsEvenForAModuleInOrder()
        Dim _LicenseInfo As LicenseInfo = NewLicense(-1, NewModule("LAB", 100))
        Dim _Alert As LicenseAlertMessage = GetAlert("LAB", _LicenseInfo)
        ' An expired licence gives a StaticError even for a module that is in order. Setting the
        ' licence's BlockAfterExpiry raises this to ForceLogout.
        Assert.Equal({LicenseAlertType.StaticError, "Licence expired"}, {_Alert.AlertType, _Alert.AlertMessage})
        _LicenseInfo.BlockAfterExpiry = True
        Assert.Equal(LicenseAlertType.ForceLogout, GetAlert("LAB", _LicenseInfo).AlertType)
    End Sub

    <Fact>
    Public Sub UnreadableLicenceGivesStaticError()
        ' When the licence cannot be read, the alert falls back to the default expired message.
        Dim _Alert As LicenseAlertMessage = _AppSecurity.GetLicenseAlert("LAB", "this is no licence", ServerUID)
        Assert.Equal({LicenseAlertType.StaticError, _AppSecurity.GetLicenseExpiredMessage()}, {_Alert.AlertType, _Alert.AlertMessage})
    End Sub

End Class
