' Keeps the version numbers in private shared fields and exposes each through a shared getter, so
' callers read them without creating an instance.
Option Explicit On
Public Class LicenseVersion

    Private Shared MajorVersion As Integer = 3
    Private Shared MinorVersion As Integer = 55
    Private Shared BetaIndex As Integer = 11
    Private Shared DisplayBeta As Boolean = False

    Public Shared Function GetMajorVersion() As Integer
        Return LicenseVersion.MajorVersion
    End Function

    Public Shared Function GetMinorVersion() As Integer
        Return LicenseVersion.MinorVersion
    End Function

    ''' <summary>
    ''' Reads the BetaIndex field, so this getter reports 11.
    ''' </summary>
    Public Shared Function GetMinorSubVersion() As Integer
        Return LicenseVersion.BetaIndex
    End Function

    Public Shared Function IsBeta() As Boolean
        Return LicenseVersion.DisplayBeta
    End Function

End Class
