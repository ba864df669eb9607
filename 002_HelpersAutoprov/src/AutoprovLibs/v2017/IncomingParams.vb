Namespace AutoprovLibs.v2017
Partial Public Class Cloud
    Public Class IncomingParams

        Public Class PhoneConfiguration
            Public Property sessionid As String                 'session
            Public Property bid As Integer                       '100/101/102/103/104
            Public Property pid As Integer                       'partner id
            Public Property lic As String                       'license key - internal md5 license generated on manufacturing
            Public Property prevlicid As String                 'previues license key internal md5 or empty
            Public Property lcid As Integer                      'localization
            Public Property id As String                        'ALWAYS is (empty)
            Public Property winuser As String                       'host or mobile pc username: need to do or already done
            Public Property workgroup As String
            Public Property domain As String
            Public Property comname As String
            Public Property pcip As String
            Public Property intusername As String                    'user name for user interaction mode with plugin
            Public Property intpassword As String                     'pass for user interaction mode with plugin
            Public Property akticketid As String                  'AK ticket id
            Public Property user As String                     'configuration /provision user name
            Public Property auth As String              'configuration auth
            Public Property display As String                   'friendly name for phone user display
            Public Property password As String                   'password for standard provision
            Public Property server_guid As String                'server guid
        End Class

        Public Class Licensing
            Public Property SchemeGUID As String
            Public Property PartnerID As Integer
            Public Property MachineID As String
            Public Property PrevMachineID As String
            Public Property LCID As String
            Public Property LangCode As String
            Public Property CustomerNumber As String
            Public Property LicenseKey As String
            Public Property ParentWindow As String
            Public Property SessionID As String
            Public Property BrandID As Integer
            Public Property PhoneState As Integer
            Public Property SDKIsInDemoMode As Boolean
            Public Property LocalPCUsername As String
            Public Property SoftwareVersion As String
        End Class
        Public Class CheckLicense
            Public Property aid As String
            Public Property licid As String
            Public Property lcid As String
            Public Property tagstr As String
            Public Property winuser As String
            Public Property localip As String
            Public Property vid As String
            Public Property user As String
            Public Property sessionid As String
        End Class



    End Class
End Class
End Namespace
