' Groups the enumerations for license state and for the reason demo mode is forced.
Imports System.Drawing
Imports System.ComponentModel

Namespace AutoprovLibs.v2
    Public Class Enums

#Region "License"

        ''' <summary>
        ''' NotSet is -1 and NotFound is 0, so the following members count on from 1: Registered is
        ''' 1 through Banned at 5.
        ''' </summary>
        Public Enum LicenseStatus
            NotSet = -1
            NotFound = 0
            Registered
            Unregistered
            Exhausted
            Deactivated
            Banned

        End Enum

#End Region

        Public Enum ForceDemoReason
            NotSet = 0
            LicenseKeyNotAccordingUrlParams
            LicenseDeleted
            LicenseNotActive
            LicenseExpired
            PhoneUnregistered
            PhoneBanned
        End Enum

    End Class
End Namespace
