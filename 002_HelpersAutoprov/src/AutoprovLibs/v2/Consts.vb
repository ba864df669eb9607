Imports HelpersAutoprov

Namespace AutoprovLibs.v2
''' <summary>
''' Const members are copied into callers at compile time, so a change only reaches assemblies
''' rebuilt against this class. The Shared fields are read at run time instead.
''' </summary>
Public Class Consts
    Public Class Security
        Public Const RequestSaltKey As String = "<REQUEST_SALT_KEY>" 'Encrypted field encryption key
    End Class

    Public Class Application
        Public Class AppVarNames
            Public Const config As String = "Application_Configuration"
        End Class
    End Class

    Public Class Config
        Public Const DbType As Int32 = 0 'db_types
        Public Const AppInit As Boolean = False
        Public Const AppCheckDb As Boolean = True
        Public Const AprTemplateFilePath As String = "c:\xwcg\xwcg_template.apr"
        Public Const UseCryptedIncomingParams As Boolean = True
        Public Const AutoBackup As Boolean = False
        ''' <summary>
        ''' Assigning Nothing to an Int32 constant gives 0.
        ''' </summary>
        Public Const AutoBackupTimer As Int32 = Nothing

        Public Const DbBackupEnabled As Boolean = True
        ''' <summary>
        ''' 24 * 60 = 1440, which matches the 24-hour comment only if the unit is minutes.
        ''' </summary>
        Public Const DbBackupTimer As Int32 = 24 * 60 'every 24h
        Public Const DbBackupMaxCount As Int32 = 10

        ''' <summary>
        ''' 2 * 60 = 120 seconds, i.e. two minutes.
        ''' </summary>
        Public Const PollCounterTimer As Int32 = 2 * 60 'seconds
        Public Const LogLicenseValidation As Boolean = False
        Public Const LogSoftwareSign As Boolean = False
        Public Const LogSoftwarePatchInfo As Boolean = False

        Public Class DbSQlite
            Public Const FilePath As String = "c:/NinjaAutoprovAppData/autoprovisioning.db3"
        End Class

        Public Class DbOleDb
            Public Const FilePath As String = "c:/NinjaAutoprovAppData/autoprovisioning.mdb"
        End Class

        Public Class DbMySql
            Public Const Host As String = "localhost"
            Public Const Port As Int32 = 3306
            Public Const Database As String = "autoprovisioning"
            Public Const User As String = "user_abc"
            Public Const Password As String = ""
            Public Const Timeout As Integer = 300
        End Class

        Public Class Sync
            Public Class PhoneLicenses
                Public Const Enabled As Boolean = False
                Public Const Type As Int32 = 151

                Public Const IsBgTask = False
                Public Const BgTaskTimerInMinutes As Int32 = 2

                ''' <summary>
                ''' Unlike the constants, this is a mutable Shared field, initialised once when the
                ''' class is first used.
                ''' </summary>
                Public Shared TimeStamp As Date = New Date(1899, 12, 31, 23, 59, 59) 'assigning specific start values shall assure first running after start
                ''' <summary>
                ''' Enum.GetName runs at type initialisation and stores the member name, as text,
                ''' for the PhoneLicenses value.
                ''' </summary>
                Public Shared Description As String = [Enum].GetName(GetType(HelpersAutoprov.Enums.Sync.SyncType), HelpersAutoprov.Enums.Sync.SyncType.PhoneLicenses)

                Public Const SaveXmlResults As Boolean = False
                ''' <summary>
                ''' Path.Combine inserts the platform separator between parts, so on Windows the
                ''' root's trailing "/" is followed by "\" between logs and sync_phone_licenses.
                ''' </summary>
                Public Shared XmlResultsFolder As String = IO.Path.Combine("C:/NinjaAutoprovAppData/", "logs", "sync_phone_licenses")
            End Class
        End Class
    End Class

    Public Class CloudLicense
        Public Class MasterLicenseCheck
            Public Const Enabled As Boolean = True
            Public Const URL As String = "https://portal.vendor.example/NinjaAutoprov/services.aspx?check_master_license"
            Public Const TimerMinutes As Int32 = 30
            Public Const MaxFailuresEnabled As Int32 = 20
        End Class

        Public Class Brands
            'DEPRECATED URL Cause of sud issue with the old url hosting 
            Public Class Brand0
                Public Const BrandID As Int32 = 20
                Public Const BrandName As String = "NinjaE"
                ''' <summary>
                ''' Each brand pairs a numeric BrandID and name with a download location. The
                ''' OBSOLETE__ field keeps the former host that the comment above marks deprecated.
                ''' </summary>
                Public Const TemplateURL As String = "http://files.vendor.example/ninja/Enterprise/NinjaEnt.exe"
                Public Const OBSOLETE__TemplateURL_OLD As String = "http://files.legacy-vendor.example/Enterprise/NinjaEnt.exe"
            End Class

            Public Class Brand1
                Public Const BrandID As Int32 = 100
                Public Const BrandName As String = "Juggler"
                Public Const TemplateURL As String = "http://files.vendor.example/juggler/JugglerEnt.exe"
                Public Const OBSOLETE__TemplateURL_OLD As String = "http://files.legacy-vendor.example/Juggler/JugglerEnt.exe"
            End Class

        End Class

        Public Class Format
            ''' <summary>
            ''' The {0} placeholder is filled through String.Format and forms the host part of the
            ''' URL.
            ''' </summary>
            Public Const AutoprovURL As String = "http://{0}/NinjaAutoprov/"
        End Class

        Public Class Params
            Public Class OutlookPlugin
                Public Const MaxVersion As Int32 = 16
                ''' <summary>
                ''' These parameters are Int32 flags rather than Boolean, and the trailing comments
                ''' mark 0 as disabled.
                ''' </summary>
                Public Const IsLicensed As Int32 = 0 'Disabled
            End Class

            Public Class TAPI
                Public Const Enabled As Int32 = 0 'Disabled
            End Class

            Public Class P2PEncryption
                Public Const Enabled As Int32 = 0 'Disabled
            End Class

            Public Class DesktopSharing
                Public Const Enabled As Int32 = 0 'Disabled
            End Class

            Public Class AudioCodec
                Public Const _1080_Enabled As Int32 = 0 'Disabled
                ''' <summary>
                ''' The trailing comment gives this count in channels.
                ''' </summary>
                Public Const _1080_LicenseCount As Int32 = 2 '2 channels
            End Class

            Public Class VideoCodecs
                Public Const _1001_Enabled As Int32 = 0 'Disabled
                Public Const _1002_Enabled As Int32 = 0 'Disabled
            End Class
        End Class
    End Class
End Class
End Namespace
