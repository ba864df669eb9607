Namespace AutoprovLibs.v1

    ''' <summary>
    ''' Product types of the v1 key handling (KeysLicense). Not the server's own licence, which is
    ''' HelpersAutoprov.XLicense.
    ''' </summary>
    Public Class XLicense

        Public Enum LicenseTyp
            NotSet = 0
            ''' <summary>
            ''' Phone licence keys of the autoprovisioning server (ninja_keys_license_codes).
            ''' </summary>
            Autoprovisioning = 1
        End Enum

    End Class

End Namespace
