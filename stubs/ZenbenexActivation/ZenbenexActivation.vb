' Stand-in for the maker's activation client, which asks the maker's licence and update server.
' That server cannot be had, so this class answers as a server that refuses every licence and
' every update: no key, setting, date, file or argument lets a licence pass.
Public Class ZenbenexActivation

    ''' <summary>
    ''' 0 serial, 1 status, 2 name, 3 company, 4 date limit, 5 version limit, 6 last verified,
    ''' 7 function, 9 last checked. The status is always "invalid".
    ''' </summary>
    Public Function checkLicense(ByVal productNumber As String, ByVal productVersion As String) As String()
        Dim LicenseArray(20) As String
        LicenseArray(1) = "invalid"
        LicenseArray(7) = "checkLicense"
        LicenseArray(9) = Now.ToString("s")
        Return LicenseArray
    End Function

    ''' <summary>
    ''' Empty text is a date that was never set, the unset DateTime of year 1.
    ''' </summary>
    Public Function StringToDateTime(ByVal DateText As String) As DateTime
        If String.IsNullOrEmpty(DateText) Then Return New DateTime
        Return DateTime.Parse(DateText, Globalization.CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' 1 status, 2 the call that refused, 3 why, 4 version available, 5 most current version,
    ''' 6 changes. The status is never "available".
    ''' </summary>
    Public Function CheckForUpdate(ByVal productNumber As String, ByVal productVersion As String, ByVal versionLimit As String) As String()
        Dim UpdateArray(20) As String
        UpdateArray(1) = "refused"
        UpdateArray(2) = "CheckForUpdate"
        UpdateArray(3) = "No update for product " & productNumber & " version " & productVersion & ": the licence is not valid."
        Return UpdateArray
    End Function

End Class
