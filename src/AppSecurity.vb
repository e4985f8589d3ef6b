' Builds a machine fingerprint, uses it as the key for an encrypted, delimited license text, and
' reads that text back into expiry states and alert levels. GetServerUID gathers CPU and BIOS
' values from WMI through GetIdentifier and reduces them to an MD5 hex digest. GetLicenseAlert
' passes that digest as the HashKey to GetLicenseInfo, so a license is read with the same key
' material CreateLicense was given. CreateLicense writes LicenseInfo into a text using ~, ^ and |
' as separators and encrypts it. GetLicenseInfo reverses that layout and derives Expired,
' NearingExpiry and DaysToExpire against today, and GetLicenseAlert reduces the result for one
' module to a message and alert type.
Imports System.Globalization
Imports System.Text
Imports System.Management
Imports System.Security.Cryptography

''' <summary>
''' AppSecurity Class  - Shall be used for One time Activation/Licensing
''' </summary>
''' <remarks></remarks>
Public Class AppSecurity

    ''' <summary>
    ''' Any exception while reading WMI or hashing gives an empty string instead of a digest, so
    ''' callers get no error to tell a failure apart from a result.
    ''' </summary>
    Public Function GetServerUID() As String
        Try
            Dim strCustomSignature As String
            ' The labels and the "|" separator are part of the hashed text, so changing them
            ' changes every machine's ID and the key derived from it.
            strCustomSignature = "CPUID:" & GetCPUID() & "|" & "BIOSID:" & GetBiosID()
            Return GetHash(strCustomSignature)
        Catch e As Exception
            Return ""
        End Try
    End Function

    Private Function GetCPUID() As String
        ' Falls back step by step: UniqueId, then ProcessorId, then Name (or Manufacturer if Name
        ' is empty) with MaxClockSpeed appended. A result of "" can still come back if every
        ' property is empty.
        Dim CPUId As String = GetIdentifier("Win32_Processor", "UniqueId")
        If CPUId = "" Then
            CPUId = GetIdentifier("Win32_Processor", "ProcessorId")
            If CPUId = "" Then
                CPUId = GetIdentifier("Win32_Processor", "Name")
                If CPUId = "" Then CPUId = GetIdentifier("Win32_Processor", "Manufacturer")
                CPUId += GetIdentifier("Win32_Processor", "MaxClockSpeed")
            End If
        End If
        Return CPUId
    End Function

    Private Function GetBaseID() As String
        ' Concatenates board model, manufacturer, name and serial number with no separator.
        GetBaseID = GetIdentifier("Win32_BaseBoard", "Model") & GetIdentifier("Win32_BaseBoard", "Manufacturer") & GetIdentifier("Win32_BaseBoard", "Name") & GetIdentifier("Win32_BaseBoard", "SerialNumber")
    End Function

    Private Function GetVideoID() As String
        ' Concatenates the video driver version and adapter name with no separator.
        GetVideoID = GetIdentifier("Win32_VideoController", "DriverVersion") & GetIdentifier("Win32_VideoController", "Name")
    End Function

    Private Function GetBiosID() As String
        ' Six BIOS properties are joined with no separator, so the order here is part of the
        ' fingerprint.
        Return GetIdentifier("Win32_BIOS", "Manufacturer") & GetIdentifier("Win32_BIOS", "SMBIOSBIOSVersion") & GetIdentifier("Win32_BIOS", "IdentificationCode") & GetIdentifier("Win32_BIOS", "SerialNumber") & GetIdentifier("Win32_BIOS", "ReleaseDate") & GetIdentifier("Win32_BIOS", "Version")
    End Function

    ''' <summary>
    ''' Returns the property from the first instance whose value converts to text, or "" if there
    ''' are no instances or every one fails. Errors from GetInstances itself are not caught here and
    ''' reach the caller's Try.
    ''' </summary>
    Private Function GetIdentifier(ByVal wmiClass As String, ByVal wmiProperty As String) As String
        'Return an identifier     
        Dim result As String = ""
        Dim mc As New Management.ManagementClass(wmiClass)
        Dim moc As Management.ManagementObjectCollection = mc.GetInstances()
        For Each mo As Management.ManagementObject In moc
            If result = "" Then
                'Only get the first one
                Try
                    ' A property that is Nothing makes ToString throw, which is logged, and the
                    ' loop moves on to the next instance.
                    result = mo(wmiProperty).ToString()

                    ' Leaves after the first successful conversion even when the text is empty, so
                    ' later instances are never consulted.
                    Exit For
                Catch ex As Exception
                    Dim _GenFunction As New GenFunction
                    _GenFunction.AddToLogFile("Security : GetIdentifier : Failed to Get HWIdentifier" & " " & wmiClass & "," & wmiProperty, "", "")

                End Try
            End If
        Next
        Return result
    End Function

    Private Function GetHash(ByVal sString As String) As String
        'Hash the data 
        Dim oMD5Hasher As MD5 = New MD5CryptoServiceProvider
        Dim oASCIIEncoding As New ASCIIEncoding
        ' ASCIIEncoding turns any non-ASCII character into "?", so values differing only in such
        ' characters hash the same.
        Dim bytes As Byte() = oASCIIEncoding.GetBytes(sString)
        Return ToHex(oMD5Hasher.ComputeHash(bytes))
    End Function

    ''' <summary>
    ''' Writes two uppercase hex digits per byte, with a hyphen after every second byte except the
    ''' last. For bytes 1A 2B 3C it gives "1A2B-3C", and a 16-byte MD5 digest gives eight groups of
    ''' four digits.
    ''' </summary>
    Friend Shared Function ToHex(ByVal ba As Byte()) As String
        If ba Is Nothing OrElse ba.Length = 0 Then
            Return String.Empty
        End If
        Dim hexStr As New StringBuilder
        Dim i As Integer = 0
        For Each b As Byte In ba
            i += 1
            hexStr.Append(String.Format("{0:X2}", b))
            If i Mod 2 = 0 And i < ba.Length Then hexStr.Append("-")
        Next
        Return hexStr.ToString()
    End Function

    <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Never)> _
    Public Function CreateLicense(ByVal _LicenseInfo As LicenseInfo, ByVal HashKey As String, ByVal LicenseKey As String) As String
        Dim _GenFunction As New GenFunction
        Try
            ' Creation is refused unless the caller supplies this exact key; the thrown exception
            ' ends in the catch, so the result is "" rather than an error.
            If LicenseKey <> "<LICENSE_CREATION_KEY>" Then
                Throw New Exception("Not Allowed")
            End If
            Dim sb As New Text.StringBuilder
            ' The layout is: 0 company, 1 issue date, 2 expiry date, 3 mode, 4 user count, 5
            ' clinic count, 6 warning text, 7 expired text, 8 modules, 9 block flag, 10 warning
            ' days, 11 license type. Values are written unescaped, so they must not contain ~, ^
            ' or |, or GetLicenseInfo would split them into the wrong fields.
            sb.Append(_LicenseInfo.CompanyName & "~")
            sb.Append(_LicenseInfo.IssueDate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & "~")
            sb.Append(_LicenseInfo.ExpiryDate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & "~")
            sb.Append(_LicenseInfo.LicenseMode & "~")
            sb.Append(_LicenseInfo.UserCount & "~")
            sb.Append(_LicenseInfo.NoOfLicensedClinics & "~")
            sb.Append(_LicenseInfo.WarningMessage & "~")
            sb.Append(_LicenseInfo.ExpiredMessage & "~")
            ' Each module is written as code^date^warning^expired^flag|. The list fills field 8
            ' directly after field 7's "~", and with no modules field 8 is empty.
            For Each _LicensedModule As LicensedModule In _LicenseInfo.LicensedModules
                sb.Append(_LicensedModule.ModuleCode & "^")
                ' A default date (zero ticks) is stored as an empty field, which GetLicenseInfo
                ' reads as "inherit the license expiry".
                If _LicensedModule.ExpiryDate.Ticks > 0 Then
                    sb.Append(_LicensedModule.ExpiryDate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & "^")
                Else
                    sb.Append("^")
                End If

                sb.Append(_LicensedModule.WarningMessage & "^")
                sb.Append(_LicensedModule.ExpiredMessage & "^")
                sb.Append(IIf(_LicensedModule.BlockAfterExpiry = True, "1", "0") & "|")
            Next
            sb.Append("~" & IIf(_LicenseInfo.BlockAfterExpiry = True, "1", "0"))
            sb.Append("~" & _LicenseInfo.WarningPriorDays)
            sb.Append("~" & _LicenseInfo.LicenseType)
            ' The same fixed text around HashKey is used in GetLicenseInfo, so both must change
            ' together.
            Return _GenFunction.EncryptText(sb.ToString, "<KEY_PREFIX>" + HashKey + "<KEY_SUFFIX>")
        Catch ex As Exception
            _GenFunction.AddToLogFile("Security : CreateLicense " + ex.Message, "", "")
            Return ""

        End Try

    End Function

    Public Function GetLicenseInfo(ByVal LicenseData As String, ByVal HashKey As String) As LicenseInfo
        Dim _GenFunction As New GenFunction
        Dim _LicenseInfo As New LicenseInfo
        Try
            Dim strLicenseInfo As String = _GenFunction.DecryptText(LicenseData, "<KEY_PREFIX>" + HashKey + "<KEY_SUFFIX>")
            ' Split on "~" gives the field layout written by CreateLicense.
            Dim strData() As String = strLicenseInfo.Split("~")

            ' Only eight fields are checked here, but index 9 is read further down, so fewer than
            ' ten fields ends in the catch and Nothing.
            If strData.Length < 8 Then Throw New Exception("Invalid License Data")

            _LicenseInfo.CompanyName = strData(0)

            If _GenFunction.ConvertToDate(strData(1), _LicenseInfo.IssueDate, "dd/MM/yyyy") = False Then
                Throw New Exception("Invalid License Data")
            End If

            'Warning Days set in Each License
            If strData.Length > 10 Then
                _LicenseInfo.WarningPriorDays = CInt(strData(10))
            Else
                _LicenseInfo.WarningPriorDays = 10
            End If

            If _GenFunction.ConvertToDate(strData(2), _LicenseInfo.ExpiryDate, "dd/MM/yyyy") = False Then
                Throw New Exception("Invalid License Data")
            Else
                ' Strictly before today means expired, so the expiry day itself still counts as
                ' valid. With expiry on the 20th and 10 warning days, the 10th through 20th are
                ' nearing expiry and the 21st is expired.
                If _LicenseInfo.ExpiryDate < DateTime.Today Then
                    _LicenseInfo.Expired = True
                ElseIf _LicenseInfo.ExpiryDate.AddDays(-1 * _LicenseInfo.WarningPriorDays) <= DateTime.Today Then
                    _LicenseInfo.NearingExpiry = True
                End If
            End If
            ' DaysToExpire goes negative once the expiry date has passed.
            _LicenseInfo.DaysToExpire = DateDiff(DateInterval.Day, DateTime.Today, _LicenseInfo.ExpiryDate)
            _LicenseInfo.LicenseMode = CInt(strData(3))
            _LicenseInfo.UserCount = CInt(strData(4))
            _LicenseInfo.NoOfLicensedClinics = CInt(strData(5))
            _LicenseInfo.WarningMessage = strData(6)
            _LicenseInfo.ExpiredMessage = strData(7)
            ' Default messages are built after DaysToExpire, so the warning embeds the day count
            ' directly rather than a [NoOfDays] token.
            If String.IsNullOrEmpty(_LicenseInfo.WarningMessage) Then _LicenseInfo.WarningMessage = GetLicenseExpiryWarningMessage(_LicenseInfo.DaysToExpire)
            If String.IsNullOrEmpty(_LicenseInfo.ExpiredMessage) Then _LicenseInfo.ExpiredMessage = GetLicenseExpiredMessage()
            _LicenseInfo.BlockAfterExpiry = IIf(strData(9) = "1", True, False)
            If strData.Length > 11 Then
                ' Licenses with no field 11 are treated as Enterprise.
                _LicenseInfo.LicenseType = CInt(strData(11))
            Else
                _LicenseInfo.LicenseType = LicenseType.Enterprise
            End If

            _LicenseInfo.LicensedModules = New List(Of LicensedModule)
            ' The trailing "|" after the last module leaves an empty entry, which the length check
            ' skips.
            For Each strModuleData As String In strData(8).Split("|")
                If Len(strModuleData) > 0 Then
                    Dim _LicensedModule As New LicensedModule
                    Dim strModuleInfo() As String = strModuleData.Split("^")

                    _LicensedModule.ModuleCode = strModuleInfo(0)
                    ' An empty date, or the literal "12:00:00 AM", means the module has no date of
                    ' its own and takes the license's expiry and states.
                    If Len(strModuleInfo(1)) > 0 And strModuleInfo(1) <> "12:00:00 AM" Then
                        If _GenFunction.ConvertToDate(strModuleInfo(1), _LicensedModule.ExpiryDate, "dd/MM/yyyy") = False Then
                            Throw New Exception("Invalid License Data")
                        Else
                            If _LicensedModule.ExpiryDate < DateTime.Today Then
                                _LicensedModule.Expired = True
                            ElseIf _LicensedModule.ExpiryDate.AddDays(-1 * _LicenseInfo.WarningPriorDays) <= DateTime.Today Then
                                _LicensedModule.NearingExpiry = True
                            End If
                            _LicensedModule.DaysToExpire = DateDiff(DateInterval.Day, DateTime.Today, _LicensedModule.ExpiryDate)
                        End If

                    Else
                        _LicensedModule.ExpiryDate = _LicenseInfo.ExpiryDate

                        _LicensedModule.Expired = _LicenseInfo.Expired
                        _LicensedModule.NearingExpiry = _LicenseInfo.NearingExpiry
                        _LicensedModule.DaysToExpire = _LicenseInfo.DaysToExpire
                    End If
                    _LicensedModule.WarningMessage = strModuleInfo(2)
                    _LicensedModule.ExpiredMessage = strModuleInfo(3)
                    'Now read If Key Exists
                    If strModuleInfo.Length > 4 Then
                        _LicensedModule.BlockAfterExpiry = IIf(strModuleInfo(4) = "1", True, False)
                    End If

                    ' A license-wide block flag forces every module to block; a module flag can
                    ' add blocking but never remove it.
                    If _LicenseInfo.BlockAfterExpiry Then _LicensedModule.BlockAfterExpiry = _LicenseInfo.BlockAfterExpiry
                    If String.IsNullOrEmpty(_LicensedModule.WarningMessage) Then _LicensedModule.WarningMessage = GetLicenseExpiryWarningMessage(_LicensedModule.DaysToExpire)
                    ' Falls back to the license expired text, which has already been defaulted
                    ' above, so it is never empty here.
                    If String.IsNullOrEmpty(_LicensedModule.ExpiredMessage) Then _LicensedModule.ExpiredMessage = _LicenseInfo.ExpiredMessage
                    _LicenseInfo.LicensedModules.Add(_LicensedModule)
                End If
            Next
            Return _LicenseInfo
        Catch ex As Exception
            ' Any parse, conversion or decryption failure is logged and gives Nothing, which
            ' GetLicenseAlert treats as unlicensed.
            _GenFunction.AddToLogFile("Security : GetLicenseInfo " + ex.Message, "", "")
            Return Nothing

        End Try

    End Function

    Public Function GetLicenseExpiredMessage() As String
        Return "We find that you are not adequately licensed to continue your log-in - This could be due to your existing licenses expiring or you have exceeded maximum allowed logins system or site wide - Please copy this screen and send to your superior and a copy to corporate office of Cylaza - Sorry for the inconvenience"
    End Function

    Public Function GetLicenseExpiryWarningMessage(ByVal NoofDays As Integer) As String
        Return "We find that your existing licenses expiring in " & NoofDays & " days. Please copy this screen and send to your superior and a copy to corporate office of Cylaza - Sorry for the inconvenience"
    End Function

    Public Function GetLicenseAlert(ByVal ModuleCode As String, ByVal LicenseData As String, ByVal ServerUID As String) As LicenseAlertMessage
        Dim strCode As String = ""
        Dim _LicenseAlertMessage As New LicenseAlertMessage
        Try
            Dim _LicenseInfo As New LicenseInfo
            ' The machine ID is the key, so a license made for another machine's ID is expected to
            ' fail here and come back as Nothing.
            _LicenseInfo = GetLicenseInfo(LicenseData, ServerUID)
            If IsNothing(_LicenseInfo) Then
                _LicenseAlertMessage.AlertMessage = GetLicenseExpiredMessage()
                _LicenseAlertMessage.AlertType = LicenseAlertType.StaticError
            Else
                If _LicenseInfo.Expired Then
                    _LicenseAlertMessage.AlertMessage = _LicenseInfo.ExpiredMessage
                    If _LicenseInfo.BlockAfterExpiry Then
                        _LicenseAlertMessage.AlertType = LicenseAlertType.ForceLogout
                    Else
                        _LicenseAlertMessage.AlertType = LicenseAlertType.StaticError
                    End If
                ElseIf _LicenseInfo.NearingExpiry Then
                    ' Only custom messages containing the [NoOfDays] token change here;
                    ' DaysToExpire is converted to text for the replacement.
                    _LicenseAlertMessage.AlertMessage = _LicenseInfo.WarningMessage.Replace("[NoOfDays]", _LicenseInfo.DaysToExpire)
                    _LicenseAlertMessage.AlertType = LicenseAlertType.IgnorableWarning
                End If

                ' ElementAtOrDefault(0) gives the first module with this code, or Nothing when
                ' none matches.
                Dim _LicensedModule As LicensedModule = (From moduleItem As LicensedModule In _LicenseInfo.LicensedModules
                                                       Where moduleItem.ModuleCode = ModuleCode
                                                       Select moduleItem).ElementAtOrDefault(0)
                ' The module checks run after the license checks and overwrite them: a missing,
                ' expired or nearing-expiry module decides the alert. If the module is fine, the
                ' license-level result stays, and with no match at either level the fields keep
                ' their defaults.
                If IsNothing(_LicensedModule) Then
                    _LicenseAlertMessage.AlertMessage = _LicenseInfo.ExpiredMessage
                    If _LicenseInfo.BlockAfterExpiry Then
                        _LicenseAlertMessage.AlertType = LicenseAlertType.ForceLogout
                    Else
                        _LicenseAlertMessage.AlertType = LicenseAlertType.StaticError
                    End If
                ElseIf _LicensedModule.Expired Then
                    _LicenseAlertMessage.AlertMessage = _LicensedModule.ExpiredMessage
                    If _LicensedModule.BlockAfterExpiry Then
                        _LicenseAlertMessage.AlertType = LicenseAlertType.ForceLogout
                    Else
                        _LicenseAlertMessage.AlertType = LicenseAlertType.StaticError
                    End If
                ElseIf _LicensedModule.NearingExpiry Then
                    _LicenseAlertMessage.AlertMessage = _LicensedModule.WarningMessage.Replace("[NoOfDays]", _LicensedModule.DaysToExpire)
                    _LicenseAlertMessage.AlertType = LicenseAlertType.IgnorableWarning
                End If
            End If
            Return _LicenseAlertMessage
        Catch ex As Exception
            _LicenseAlertMessage.AlertMessage = GetLicenseExpiredMessage()
            _LicenseAlertMessage.AlertType = LicenseAlertType.StaticError
            Return _LicenseAlertMessage
        End Try

    End Function

End Class
