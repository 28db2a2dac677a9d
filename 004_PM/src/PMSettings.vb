''' <summary>
''' Holds two flags: LicenseUsersSim, which defaults to True, and IsActive, which defaults to False.
''' </summary>
Friend Class PMSettings

    Public LicenseUsersSim As Boolean = True
    Public IsActive As Boolean = False
End Class
