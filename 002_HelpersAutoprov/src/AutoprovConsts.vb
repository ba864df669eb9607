' Collects the shared constants for the autoprovisioning helpers: storage keys, file and log
' paths, page and URL templates, parameter paths and the numeric codes used in enums. Most members
' are compile-time constants, and many build on one another: file paths are concatenated from
' autoprovAppDataPath, log names are composite format strings that take a date, and skip-list
' entries join a parameter path, a mode keyword and a separator. Only a few members run anything
' at load time. WebConfig reads application settings when the type first initializes,
' Params.BrandParams gathers constants from sibling classes into an array, and xwcgModule pairs a
' module id with a name.
Option Strict On
Option Explicit On

''' <summary>
''' Holds no instance state and serves as a container for nested classes, enums and constants. Const
''' values are copied into every assembly that uses them when that assembly is compiled, so changing
''' one here takes effect elsewhere only after those callers are rebuilt.
''' </summary>
Public Class AutoprovConsts

    ' access variable names
    Public Const application_AutoBackup As String = "Application_AutoBackup"
    ''' <summary>
    ''' Each value here is a key string, and two constants that share a value would address the same
    ''' stored slot. Any new key therefore needs a distinct string, not just a distinct field name.
    ''' </summary>
    Public Const application_AutoBackupTimer As String = "Application_AutoBackupTimer"
    Public Const application_PollCounterTimer As String = "Application_PollCounterTimer"
    Public Const application_NinjaToolsHelper As String = "Application_NinjaToolsHelper"
    Public Const application_BaseURL As String = "Application_BaseURL"
    Public Const application_Context As String = "Application_Context"
    Public Const application_HTTPIncomingRequests As String = "Application_HTTPIncomingRequests"
    Public Const application_HTTPIncomingRequests_Page As String = "Application_HTTPIncomingRequests_Page"
    Public Const application_TokenList As String = "Application_TokenList"

    ''' <summary>
    ''' These keys are for per-session values, unlike the application-wide keys above. Their text
    ''' must stay distinct from the Application_ keys so the two kinds can never collide.
    ''' </summary>
    Public Const sessVars_primaryServer As String = "Session_PrimaryServer"
    Public Const sessVars_primaryServerGUID As String = "Session_PrimaryServerGUID"

    ''' <summary>
    ''' The root uses forward slashes and ends with a separator, and the Files constants append file
    ''' names to it directly. If the trailing slash is removed, joined names run straight into the
    ''' folder name. The Setups and Templates paths repeat the root as literal text instead of
    ''' concatenating it, so changing the root means editing all three lines.
    ''' </summary>
    Public Const autoprovAppDataPath As String = "C:/NinjaAutoprovAppData/"
    Public Const autoprovSetupsPath As String = "C:/NinjaAutoprovAppData/Setups/"
    Public Const autoprovTemplatesPath As String = "C:/NinjaAutoprovAppData/Templates/"
    ''' <summary>
    ''' This is a relative folder name with a trailing backslash and no drive. It only becomes a
    ''' full path when appended to a base path that already ends with a separator.
    ''' </summary>
    Public Const autoprovTempFolder As String = "Temp\"

    Public Const autoprovLicenseFileName As String = "licence.lic"
    Public Const autoprovSystemConfigFileName As String = "system.config"
    Public Const autoprovBaseParams As String = "base_params.xml"

    ''' <summary>
    ''' These are lookup keys for system settings, not the settings themselves, so whatever is
    ''' stored under them is read back as text. The recordset_count_* keys follow one naming
    ''' pattern, and any new count key should use the same prefix.
    ''' </summary>
    Public Const system_UseOleDb As String = "use_oledb"
    Public Const system_OleDbFilePath As String = "use_oledb_file_path"
    Public Const system_SoftwareFolderPath As String = "software_folder_path"
    Public Const system_RecordsetCountSchemes As String = "recordset_count_schemes"
    Public Const system_RecordsetCountGroups As String = "recordset_count_groups"
    Public Const system_RecordsetCountAccounts As String = "recordset_count_accounts"
    Public Const system_RecordsetCountAgents As String = "recordset_count_agents"
    Public Const system_RecordsetCountLogs As String = "recordset_count_logs"
    Public Const system_RecordsetCountAllLogs As String = "recordset_count_alllogs"
    Public Const system_PageTitle As String = "page_title"

    'Software Versions - XWCG', Ninja Ent.
    Public Const g_AprTemplatePathXWCG As String = "c:\xwcg\xwcg_template.apr"
    ''' <summary>
    ''' These template locations are absolute Windows paths with backslashes. The Windows file
    ''' system does not treat the case of the drive letter or folder names as significant.
    ''' </summary>
    Public Const g_AprTemplatePathNinjaEnt As String = "c:\xwcg\NinjaEnt_template.apr"
    Public Const g_AprTemplateValidation As String = "c:\xwcg\Validation_template.apr"

    'Software Versions - XWCG Branded
    Public Const g_AprTemplatePathNinjaBrand As String = "c:\xwcg\xwcg_BRAND_template.apr"

    'Software Versions - Ninja Desktop Software
    Public Const g_AprTemplatePathNinjaRequestURL As String = "c:\xwcg\xwcg_RequestURL_template.apr"

    ''' <summary>
    ''' Because this is a Const, its value is compiled into each caller. Toggling it requires
    ''' rebuilding every assembly that reads it.
    ''' </summary>
    Public Const enableDemoMode As Boolean = True

    ''' <summary>
    ''' This is a composite format string with a single placeholder. For example,
    ''' String.Format(defaultZipDeployFileNameFormat, "setupA") gives "setupA.zip".
    ''' </summary>
    Public Const defaultZipDeployFileNameFormat As String = "{0}.zip"

    Public Const defaultSimultaneousPolls As Integer = 0
    Public Const defaultPollTimer As Integer = 10

    'custom act creation
    Public Const defaultSaltKey As String = "1234567890"

    ''' <summary>
    ''' Values joined with this separator, such as "a" and "b", become "a|b". For that reason, a
    ''' value that itself contains "|" cannot be split back apart without ambiguity.
    ''' </summary>
    Public Const paramsSeparator As String = "|"

    ''' <summary>
    ''' This has the same text as skipListCR below, so a string that contains "::" cannot show by
    ''' its content alone which of the two constants produced it.
    ''' </summary>
    Public Const paramCDATA_BR As String = "::"

    Public Const skipListCR As String = "::"
    ''' <summary>
    ''' These are the mode keywords for a skip-list entry. An entry is written as path=MODE followed
    ''' by skipListCR, as shown in Params.SkipList.
    ''' </summary>
    Public Const skipListALWAYS As String = "ALWAYS"
    Public Const skipListNEVER As String = "NEVER"
    Public Const skipListEXISTS As String = "EXISTS"
    Public Const skipListNOTEXISTS As String = "NOTEXISTS"
    Public Const skipListDEFAULTVALUE As String = "DEFAULTVALUE"

    Public Const internSaltKey As String = "YOUR_INTERN_SALT_KEY"

    ''' <summary>
    ''' This marker is matched as literal text, including its spelling. Text that writes the marker
    ''' and code that searches for it must use this same constant.
    ''' </summary>
    Public Const sqlStatmentEnd As String = "%SQL_STATMENT_END%"

    Public Class Intern

        Enum SettingType

            ''' <summary>
            ''' The explicit value stays fixed even if more setting types are added before or after
            ''' this member.
            ''' </summary>
            Logo = 701

        End Enum

        ''' <summary>
        ''' The values are implicit positions: Accounts = 0, Groups = 1 and Schemes = 2. Reordering
        ''' or inserting a member changes the number that an existing name maps to.
        ''' </summary>
        Enum MessageLevel

            Accounts
            Groups
            Schemes

        End Enum

        ''' <summary>
        ''' The values run from Center = 0 to BottomRight = 4 in declaration order. Center is also
        ''' the value of an uninitialized MessagePosition.
        ''' </summary>
        Enum MessagePosition

            Center
            TopLeft
            TopRight
            BottomLeft
            BottomRight

        End Enum

        Public Class Application

            ''' <summary>
            ''' This is a Shared field, not a Const. It is set once by the type initializer and can
            ''' be reassigned at run time.
            ''' </summary>
            Public Shared CompilationDate As Date = #5/18/2011#

        End Class

        ''' <summary>
        ''' Sixteen members with implicit values from 0 (CPU_ID) to 15 (AUTOPROV_URL_SECONDARY).
        ''' Members with similar meaning in LicVars have different names in a different case and
        ''' different positions, so the two enums cannot be converted by number or by exact name.
        ''' </summary>
        Enum LicVarsOld

            CPU_ID
            HOLDER_CPU_ID
            SALT_KEY

            SIMULTANEOUS_POLLS
            ACTIVATE_POLL_TIMER
            POLL_TIMER

            BRAND_ID
            BRAND_NAME
            SETUP_DOWNLOAD_URL
            AUTOPROV_URL

            LICENSE_DATE
            ENABLE_BRANDING
            ENABLE_XWCG_ECHOS

            IS_SECONDARY_LICENSE
            AUTOPROV_URL_MASTER
            AUTOPROV_URL_SECONDARY
        End Enum

        ''' <summary>
        ''' Twenty-seven members with implicit values from 0 to 26. For example, salt_key is 8 and
        ''' modules is 26. ToString gives the exact lowercase member name, such as "salt_key".
        ''' </summary>
        Enum LicVars
            force_is_demo
            enable_branding
            enable_sign_software
            enable_xwcg_echos
            license_date
            customer_guid
            cpu_id
            holder_cpu_id
            salt_key
            server_type
            server_guid
            enable_fallback
            seats
            activate_poll_timer
            poll_timer
            allow_disable_polling
            brand_id
            brand_name
            setup_download_url
            autoprov_url
            fallback_autoprov_url
            fallback_description
            fallback_server_guid
            append_is_demo_to_poll_fetch_url
            primary_servers
            params
            modules
        End Enum

        Public Class Files

            ''' <summary>
            ''' The result joins the forward-slash root with "config.ini". Later folders in this
            ''' class add backslash segments, and Windows path APIs accept the mixed separators.
            ''' </summary>
            Public Const ConfigINI As String = autoprovAppDataPath & "config.ini"

            Public Const DbBackupsFolder As String = autoprovAppDataPath & "db_backups\"
            ''' <summary>
            ''' This is only a file name pattern with no folder. Formatting it with "x" gives a name
            ''' ending in "_backup_x.bin", and the caller must prefix DbBackupsFolder itself.
            ''' </summary>
            Public Const DbBackupFileFormat As String = "ninja_autoprov_backup_{0}.bin"

            Public Const LogNinjaAutoprovEditor As String = autoprovAppDataPath & "NinjaAutoprovEditor.log"
            Public Const LogNinjaAutoprov As String = autoprovAppDataPath & "NinjaAutoprov.log"
            Public Const LogPollNinjaAutoprov As String = autoprovAppDataPath & "NinjaAutoprovPolls.log"

            ''' <summary>
            ''' The {0} argument must already end with a separator. For example, "D:\site\" gives
            ''' "D:\site\App_Data\base_configuration.bin", while "D:\site" would give
            ''' "D:\siteApp_Data\...".
            ''' </summary>
            Public Const baseConfiguration As String = "{0}App_Data\base_configuration.bin"

            Public Class Logs

                ''' <summary>
                ''' Global is bracketed because it is a keyword. Each log path formats argument 0 as
                ''' a four-digit year, two-digit month and two-digit day. The result is one file per
                ''' calendar day, and the names sort in date order.
                ''' </summary>
                Public Const [Global] As String = autoprovAppDataPath & "logs\Global\global_{0:yyyy-MM-dd}.log"

                Public Const SoftwareSign As String = autoprovAppDataPath & "logs\SoftwareSign\sw_sign_{0:yyyy-MM-dd}.log"
                Public Const SoftwarePatchVersion As String = autoprovAppDataPath & "logs\SoftwarePatchVersion\sw_path_ver_{0:yyyy-MM-dd}.log"

                Public Const LicenseValidation As String = autoprovAppDataPath & "logs\Licensing\validation_{0:yyyy-MM-dd}.log"
                Public Const Licensing As String = autoprovAppDataPath & "logs\Licensing\licensing_{0:yyyy-MM-dd}.log"
                Public Const LicenseCheck As String = autoprovAppDataPath & "logs\Licensing\license_check_{0:yyyy-MM-dd}.log"
                Public Const LicenseCheckPoll As String = autoprovAppDataPath & "logs\Licensing\license_check_poll_{0:yyyy-MM-dd}.log"
                Public Const LicenseCheckYoda As String = autoprovAppDataPath & "logs\Licensing\license_check_yoda_{0:yyyy-MM-dd}.log"
                Public Const LicenseSDK As String = autoprovAppDataPath & "logs\Licensing\license_sdk_{0:yyyy-MM-dd}.log"

                ''' <summary>
                ''' This format needs two arguments, the date and the session id. String.Format with
                ''' only the date throws a FormatException because index 1 has no value.
                ''' </summary>
                Public Const LicensingWithSessionID As String = autoprovAppDataPath & "logs\Licensing\licensing_{0:yyyy-MM-dd}_{1}.log"

                ''' <summary>
                ''' This shares the Licensing folder with LicenseCheckYoda but uses a different file
                ''' prefix, so the two daily logs stay separate.
                ''' </summary>
                Public Const Yoda As String = autoprovAppDataPath & "logs\Licensing\yoda_{0:yyyy-MM-dd}.log"
            End Class

        End Class

    End Class

    ''' <summary>
    ''' Each name constant pairs with the GUID constant that has the same numeric suffix, so 001
    ''' goes with 001. The GUID strings include braces and differ only in their final group, which
    ''' counts from 1 to 6.
    ''' </summary>
    Public Class Contacts

        Public Const predefGroupName001 As String = "User"
        Public Const predefGroupName002 As String = "Friends"
        Public Const predefGroupName003 As String = "Family"
        Public Const predefGroupName004 As String = "Business"
        Public Const predefGroupName005 As String = "Private"
        Public Const predefGroupName006 As String = "Leisure time"

        Public Const predefGroupGUID001 As String = "{00000000-0000-0000-0001-000000000001}"
        Public Const predefGroupGUID002 As String = "{00000000-0000-0000-0001-000000000002}"
        Public Const predefGroupGUID003 As String = "{00000000-0000-0000-0001-000000000003}"
        Public Const predefGroupGUID004 As String = "{00000000-0000-0000-0001-000000000004}"
        Public Const predefGroupGUID005 As String = "{00000000-0000-0000-0001-000000000005}"
        Public Const predefGroupGUID006 As String = "{00000000-0000-0000-0001-000000000006}"

    End Class

    ''' <summary>
    ''' These keys all share the AppVarName_ prefix, which keeps them apart from the Application_
    ''' keys declared at the top of AutoprovConsts.
    ''' </summary>
    Public Class AppVarNames

        Public Const License As String = "AppVarName_License"
        Public Const Profiles As String = "AppVarName_Profiles"
        Public Const PollData As String = "AppVarName_PollData"
        Public Const BrandParamSalts As String = "AppVarName_BrandParamSalts"

    End Class

    Public Class Pages

        ''' <summary>
        ''' These are bare page names without a host or path. A full address is only produced when a
        ''' caller joins them to a base URL.
        ''' </summary>
        Public Const FetchURL As String = "xwcg.aspx"
        Public Const PollFetchURL As String = "poll.aspx"
        Public Const PollFetchURL2 As String = "poll2.aspx"
        Public Const Message As String = "message.aspx"
        ''' <summary>
        ''' &lt;$tagstr&gt; is a token in the template, not a value. String.Format does not touch
        ''' it, and it stays in the text until a caller replaces it.
        ''' </summary>
        Public Const Contacts As String = "contacts.aspx?id=<$tagstr>"
        Public Const BandWidth As String = "bandWidth.aspx"
        Public Const Services As String = "services.aspx"

        ''' <summary>
        ''' The template nests an encrypt(...) token. Its first argument is a semicolon-separated
        ''' list of key=value pairs built from more tokens, and the part after the last comma is the
        ''' session id token. Adding a field means adding another ";key=&lt;$token&gt;" pair inside
        ''' the first argument.
        ''' </summary>
        Public Const Services_UnregisterConfig As String = "services.aspx?unregister_phoneid&sessionid=<$sessionid>&str=<encrypt(aid=<$activation_id>;licid=<$license_id>,<$sessionid>)>"
        ''' <summary>
        ''' Validation and Update below differ only in the page name. Their query payloads list the
        ''' same tokens in the same order, so a change to one usually needs the same change in the
        ''' other.
        ''' </summary>
        Public Const Validation As String = "yoda.aspx?sessionid=<$sessionid>&str=<encrypt(aid=<$activation_id>;licid=<$license_id>;lcid=<$lcid>;tagstr=<$tagstr>;winuser=<$winuser>;localip=<$winlocalip>;vid=<$appversion>;user=<$username>,<$sessionid>)>"
        Public Const Update As String = "update.aspx?sessionid=<$sessionid>&str=<encrypt(aid=<$activation_id>;licid=<$license_id>;lcid=<$lcid>;tagstr=<$tagstr>;winuser=<$winuser>;localip=<$winlocalip>;vid=<$appversion>;user=<$username>,<$sessionid>)>"

        Public Class Licensing

            ''' <summary>
            ''' Default is bracketed because it is a keyword. The state token points at the same
            ''' path as Params.System.IsDemoVersion. The template ends with "id=", so the id value
            ''' must be appended to the end of the string.
            ''' </summary>
            Public Const [Default] As String = "licensing/default/license.aspx?sessionid=<$sessionid>&bid=<$brand_id>&pid=<$partner_id>&licid=<$license_id>&oid=<encrypt(<$computerid2>,<$sessionid>)>&lcid=<$lcid>&cunr=<urlencode($customer_number)>&aid=<encrypt(<$activation_id>,<$sessionid>)>&parentwindow=<$parentwindowclass>&state=<$xrg:\System\IsDemoVersion>&id="

        End Class

    End Class

    Public Class PollFetchURL

        ''' <summary>
        ''' Four placeholders are filled positionally. For example, String.Format(QueryString, "L",
        ''' 7, "S", "A") gives "lic=L&amp;lcid=7&amp;sch=S&amp;acc=A&amp;aid=---ActivationID---",
        ''' and the activation marker stays literal after formatting.
        ''' </summary>
        Public Const QueryString As String = "lic={0}&lcid={1}&sch={2}&acc={3}&aid=---ActivationID---"
        ''' <summary>
        ''' This ends with "&amp;", so it must be placed before the query string. AppendIsDemo and
        ''' AppendACS start with "&amp;" and must follow it.
        ''' </summary>
        Public Const PrependEncrypt As String = "sc=1&"
        Public Const AppendIsDemo As String = "&isdemo=%%IsDemoVersion%%"
        ''' <summary>
        ''' String.Format inserts the username and password as given. It does not URL-encode them,
        ''' so characters like "&amp;" in a value would split the query unless they are encoded
        ''' first.
        ''' </summary>
        Public Const AppendACS As String = "&acs_username={0}&acs_password={1}"

    End Class

    Public Class PlaceHolder

        ''' <summary>
        ''' This uses the same %%name%% token style as AppendIsDemo. It is plain text that a caller
        ''' must search for and replace.
        ''' </summary>
        Public Const Username As String = "%%Username%%"

    End Class

    Public Class WebConfig

        ''' <summary>
        ''' Shared field initializers run in textual order. This line must stay above the DEFAULT_
        ''' fields, or they would index a collection that is still Nothing. A key missing from the
        ''' configuration makes the matching field Nothing, and the values are read once, when the
        ''' type first initializes.
        ''' </summary>
        Private Shared appSetts As System.Collections.Specialized.NameValueCollection = System.Configuration.ConfigurationManager.AppSettings

        Public Shared DEFAULT_PAGE_TITLE As String = appSetts("DEFAULT_PAGE_TITLE")
        Public Shared DEFAULT_SOFTWARE_FOLDER_PATH As String = appSetts("DEFAULT_SOFTWARE_FOLDER_PATH")
        Public Shared DEFAULT_COUNT_GROUPS As String = appSetts("DEFAULT_COUNT_GROUPS")
        Public Shared DEFAULT_COUNT_ACCOUNTS As String = appSetts("DEFAULT_COUNT_ACCOUNTS")
        Public Shared DEFAULT_COUNT_AGENTS As String = appSetts("DEFAULT_COUNT_AGENTS")
        Public Shared DEFAULT_COUNT_SCHEMES As String = appSetts("DEFAULT_COUNT_SCHEMES")
        Public Shared DEFAULT_COUNT_LOGS As String = appSetts("DEFAULT_COUNT_LOGS")
        Public Shared DEFAULT_COUNT_ALL_LOGS As String = appSetts("DEFAULT_COUNT_ALL_LOGS")

    End Class

    Public Class LocalFiles

        ''' <summary>
        ''' This is a relative path, so it only points at a file once it is joined with an
        ''' application root that ends with a separator.
        ''' </summary>
        Public Const SoftphoneRequestWhiteList As String = "App_Data\white_list_params.xml"

    End Class

    Public Class Software

        Public Const ChilkatZipLicence As String = "YOUR_CHILKAT_UNLOCK_CODE"

        Public Const LocalAppDataFolder As String = "App_Data\"
        ''' <summary>
        ''' Unlike baseConfiguration, this pattern adds its own backslash after {0}. The argument
        ''' must therefore not end with one: "D:\site" gives "D:\site\App_Data\fwdsetup\".
        ''' </summary>
        Public Const fwdSetupFolder As String = "{0}\App_Data\fwdsetup\"
        Public Const fwdSetupExe As String = "fwdsetup.exe"
        Public Const fwdSetupIni As String = "fwdsetup.ini"
        Public Const ___setupMsi As String = "setup.msi"
        Public Const FileNameNinjaIcon As String = "NinjaEnt.ico"

        ''' <summary>
        ''' String.Format fills {0} but leaves %TMP% unchanged. The text only becomes a usable
        ''' folder after an expansion step such as Environment.ExpandEnvironmentVariables.
        ''' </summary>
        Public Const UnzipDir As String = "%TMP%\{0}\"

        ''' <summary>
        ''' As plain strings, "6.10.0" sorts before "6.5.3". Parsing both into System.Version
        ''' compares each part as a number instead.
        ''' </summary>
        Public Const MinVersionForBuild As String = "6.5.3"

        Public Class FetchURL

            Public Class Names

                ''' <summary>
                ''' Names and Values are parallel arrays matched by index. For example,
                ''' Names.Base(0) "lic" pairs with Values.Base(0) "license_id", and Names.Base(3)
                ''' "id" pairs with "tagstr". Each Base array has eleven entries, so inserting into
                ''' one array without the other misaligns every later pair.
                ''' </summary>
                Public Shared Base As String() = {"lic",
                                                  "prevlicid",
                                                  "lcid",
                                                  "id",
                                                  "winuser",
                                                  "workgroup",
                                                  "domain",
                                                  "ComName",
                                                  "PCIP",
                                                  "intusername",
                                                  "intpassword"}

                ''' <summary>
                ''' This single-entry array pairs with Values.Base_min_7_2_1 by index, just like the
                ''' Base arrays.
                ''' </summary>
                Public Shared Base_min_7_2_1 As String() = {"akticketid"}

                ''' <summary>
                ''' The three entries here pair with Values.SipUserData in order: "user" with
                ''' "userid", "auth" with "authusername" and "display" with "displayname".
                ''' </summary>
                Public Shared SipUserData As String() = {"user",
                                                         "auth",
                                                         "display"}

                Public Shared SipUserPwd As String() = {"password"}

                Public Shared ACS As String() = {"ACSUsername",
                                                 "ACSPassword"}
            End Class

            Public Class Values
                ''' <summary>
                ''' These arrays are ReadOnly in neither reference nor content. Any caller can
                ''' replace an element at run time, and every later reader in the process sees the
                ''' change.
                ''' </summary>
                Public Shared Base As String() = {"license_id",
                                                  "oldlicense_id",
                                                  "lcid",
                                                  "tagstr",
                                                  "winuser",
                                                  "winworkgroup",
                                                  "windomain",
                                                  "wincomputername",
                                                  "winlocalip",
                                                  "intusername",
                                                  "intpassword"}

                Public Shared Base_min_7_2_1 As String() = {"akticketid"}

                Public Shared SipUserData As String() = {"userid",
                                                         "authusername",
                                                         "displayname"}

                Public Shared SipUserPwd As String() = {"password"}

                ''' <summary>
                ''' Here the names and values are identical, so this pair maps each entry to itself.
                ''' </summary>
                Public Shared ACS As String() = {"ACSUsername",
                                                 "ACSPassword"}

            End Class

        End Class

    End Class

    Public Class Params

        ''' <summary>
        ''' This builds a 17-entry array from Const fields of sibling classes. Because those fields
        ''' are constants, their values are in place before this Shared initializer runs. Inside
        ''' Params, Brand and License resolve to the nested classes declared here.
        ''' </summary>
        Public Shared BrandParams As String() = {Compiler.ArchiveName,
                                                 Brand.CheckExeName,
                                                 Brand.BrandID,
                                                 Brand.ResellerID,
                                                 Brand.URL_Reg,
                                                 Brand.URL_Shop,
                                                 Brand.URL_Website,
                                                 AutoProvisioning.Enabled,
                                                 OutlookPlugin.NoLicenseURL,
                                                 License.CompanyName,
                                                 License.CustomerNumber,
                                                 License.FirstName,
                                                 License.LastName,
                                                 Updates.Enabled,
                                                 Updates.VersionApplication,
                                                 Updates.VersionUpdater,
                                                 Tapi.TspVersion}

        Public Class SkipList

            ''' <summary>
            ''' The constants below build an entry from a path, "=", a mode keyword and skipListCR.
            ''' For example, Password evaluates to "\Accounts\Account_0\Password=EXISTS::".
            ''' </summary>
            Public Const Path As String = "\SkipList"

            Public Const Password As String = "\Accounts\Account_0\Password=" & skipListEXISTS & skipListCR
            Public Const RememberIntUsername As String = "\Accounts\Account_0\RememberIntUsername=" & skipListEXISTS & skipListCR

        End Class


        ''' <summary>
        ''' FetchURLs and Enabled spell the root "\Autoprovisioning" with a lowercase p, while the
        ''' KeepAlive and message paths use "\AutoProvisioning". A case-sensitive comparison on the
        ''' root sees them as two different prefixes.
        ''' </summary>
        Public Class AutoProvisioning

            Public Const KeepAlivePollFetchURL As String = "\AutoProvisioning\KeepAlivePollFetchURL"
            Public Const KeepAlivePollFetchURLs As String = "\AutoProvisioning\KeepAlivePollFetchURLs"
            Public Const MessageURL As String = "\AutoProvisioning\AfterAutoProvImportedMessageInfoURL"
            Public Const KeepAlivePollActivated As String = "\AutoProvisioning\KeepAlivePollActivated"
            Public Const KeepAlivePollTimerSeconds As String = "\AutoProvisioning\KeepAlivePollTimerSeconds"

            Public Const FetchURLs As String = "\Autoprovisioning\FetchURLs"

            Public Const Enabled As String = "\Autoprovisioning\Enabled"

        End Class

        Public Class Accounts

            Public Const ShowTagStr As String = "\Accounts\ShowTagStr"

            ''' <summary>
            ''' Account is a complete path. Account_ is a prefix that expects an index appended to
            ''' it, so "\Accounts\Account_" &amp; 2 gives "\Accounts\Account_2".
            ''' </summary>
            Public Const Account As String = "\Accounts\Account"
            Public Const Account_ As String = "\Accounts\Account_"

            ''' <summary>
            ''' These fixed paths match what the Account_X formats produce with index 0.
            ''' </summary>
            Public Class Account_0

                Public Const IntPassword As String = "\Accounts\Account_0\IntPassword"
                Public Const TagStr As String = "\Accounts\Account_0\TagStr"

            End Class


            Public Class Account_X

                ' fetch only these params from Account and not from Account_X 
                Public Const AudioCodecRank As String = "\Accounts\Account\AudioCodecRank"
                Public Const VideoCodecRank As String = "\Accounts\Account\VideoCodecRank"

                ''' <summary>
                ''' {0} is the account index. For example, String.Format(Username, 3) gives
                ''' "\Accounts\Account_3\Username".
                ''' </summary>
                Public Const OverwriteUser As String = "\Accounts\Account_{0}\OverwriteUser"
                Public Const DisplayName As String = "\Accounts\Account_{0}\DisplayName"
                Public Const Username As String = "\Accounts\Account_{0}\Username"
                Public Const AuthUsername As String = "\Accounts\Account_{0}\AuthUsername"
                Public Const Password As String = "\Accounts\Account_{0}\Password"
                Public Const Realm As String = "\Accounts\Account_{0}\Realm"
                Public Const RememberIntUsername As String = "\Accounts\Account_{0}\RememberIntUsername"

            End Class

            ''' <summary>
            ''' Six login fields each have a Remember, a Require and a chk...Visible constant:
            ''' Displayname, Username, AuthUsername, Password, IntUsername and IntPassword. A new
            ''' field needs all three constants to keep the groups aligned.
            ''' </summary>
            Public Class CustomLogin

                Public Const Enabled As String = "\Accounts\CustomLogin\Enabled"

                Public Const RememberDisplayname As String = "\Accounts\CustomLogin\RememberDisplayname"
                Public Const RememberUsername As String = "\Accounts\CustomLogin\RememberUsername"
                Public Const RememberAuthUsername As String = "\Accounts\CustomLogin\RememberAuthUsername"
                Public Const RememberPassword As String = "\Accounts\CustomLogin\RememberPassword"
                Public Const RememberIntUsername As String = "\Accounts\CustomLogin\RememberIntUsername"
                Public Const RememberIntPassword As String = "\Accounts\CustomLogin\RememberIntPassword"
                Public Const IntUsername As String = "\Accounts\CustomLogin\IntUsername"
                Public Const IntPassword As String = "\Accounts\CustomLogin\IntPassword"
                Public Const UseAutoProvFetchURL As String = "\Accounts\CustomLogin\UseAutoProvFetchURL"

                Public Const RequireDisplayname As String = "\Accounts\CustomLogin\RequireDisplayname"
                Public Const RequireUsername As String = "\Accounts\CustomLogin\RequireUsername"
                Public Const RequirePassword As String = "\Accounts\CustomLogin\RequirePassword"
                Public Const RequireAuthUsername As String = "\Accounts\CustomLogin\RequireAuthUsername"
                Public Const RequireIntUsername As String = "\Accounts\CustomLogin\RequireIntUsername"
                Public Const RequireIntPassword As String = "\Accounts\CustomLogin\RequireIntPassword"

                Public Const chkRememberDisplaynameVisible As String = "\Accounts\CustomLogin\chkRememberDisplaynameVisible"
                Public Const chkRememberUsernameVisible As String = "\Accounts\CustomLogin\chkRememberUsernameVisible"
                Public Const chkRememberPasswordVisible As String = "\Accounts\CustomLogin\chkRememberPasswordVisible"
                Public Const chkRememberAuthUsernameVisible As String = "\Accounts\CustomLogin\chkRememberAuthUsernameVisible"
                Public Const chkRememberIntUsernameVisible As String = "\Accounts\CustomLogin\chkRememberIntUsernameVisible"
                Public Const chkRememberIntPasswordVisible As String = "\Accounts\CustomLogin\chkRememberIntPasswordVisible"

            End Class

        End Class

        Public Class Brand

            Public Const BrandID As String = "\Brand\BrandID"
            Public Const PartnerID As String = "\Brand\PartnerID"
            Public Const CheckExeName As String = "\Brand\CheckExeName"
            Public Const ResellerID As String = "\Brand\ResellerID"
            Public Const SetupType As String = "\Brand\SetupType"

            Public Const URL_Reg As String = "\Brand\URL_Reg"
            Public Const URL_Shop As String = "\Brand\URL_Shop"
            Public Const URL_Website As String = "\Brand\URL_Website"

        End Class

        ''' <summary>
        ''' Inside Compiler, the name Brand refers to the constant below and License refers to the
        ''' nested class, which hides Params.Brand and Params.License. Code placed in this class
        ''' must qualify those as Params.Brand and Params.License.
        ''' </summary>
        Public Class Compiler

            Public Const ArchiveName As String = "\CompilerValue\ArchiveName"
            Public Const SetupTemplate As String = "\CompilerValue\SetupTemplate"
            Public Const AlternativeSetup As String = "\CompilerValue\AlternativeSetup"
            Public Const AlternativeAPR As String = "\CompilerValue\AlternativeAPR"

            Public Const Brand As String = "\CompilerValue\Brand"
            Public Const BrandSetup As String = "\CompilerValue\BrandSetup"
            Public Const BrandFileName As String = "\CompilerValue\BrandFileName"
            Public Const BrandDesktop As String = "\CompilerValue\BrandDesktop"
            Public Const DelBrandDesktop As String = "\CompilerValue\DelBrandDesktop"
            Public Const BrandMutex As String = "\CompilerValue\BrandMutex"

            Public Const AppIDBrand As String = "\CompilerValue\AppIDBrand"

            Public Const CTIChecked As String = "\CompilerValue\CTIChecked"

            Public Const ShowLicForm As String = "\CompilerValue\ShowLicForm"
            Public Const ShowCustomForm1 As String = "\CompilerValue\ShowCustomForm1"
            Public Const ShowBuildForm As String = "\CompilerValue\ShowBuildForm"

            Public Const CheckLic As String = "\CompilerValue\CheckLic"
            Public Const OTL As String = "\CompilerValue\OTL"
            Public Const TAPI As String = "\CompilerValue\TAPI"
            Public Const Deployment As String = "\CompilerValue\Deployment"
            Public Const StartSoft As String = "\CompilerValue\StartSoft"
            Public Const Dir As String = "\CompilerValue\Dir"
            Public Const NoDesktopICOs As String = "\CompilerValue\NoDesktopICOs"
            Public Const NoWinStartGroup As String = "\CompilerValue\NoWinStartGroup"

            Public Const SkipSIPUserDatainFetchURL As String = "\CompilerValue\SkipSIPUserDatainFetchURL"
            Public Const SkipSIPUserPWDinFetchURL As String = "\CompilerValue\SkipSIPUserPWDinFetchURL"
            Public Const EncryptPollRequest As String = "\CompilerValue\EncryptPollRequest"
            Public Const AppendLCIDToPollURL As String = "\CompilerValue\AppendLCIDToPollURL"
            Public Const WebShopURL As String = "\CompilerValue\WebShopURL"

            Public Const FetchOnlyValidUserAccounts As String = "\CompilerValue\FetchOnlyValidUserAccounts"

            Public Const WriteLicenseURLswithLicDeregister As String = "\CompilerValue\WriteLicenseURLswithLicDeregister"
            Public Const DontCheckLicenseCount As String = "\CompilerValue\DontCheckLicenseCount"

            Public Const Manufacturer As String = "\CompilerValue\Manufacturer"
            Public Const Comments As String = "\CompilerValue\Comments"
            Public Const Contact As String = "\CompilerValue\Contact"
            Public Const HelpLink As String = "\CompilerValue\HelpLink"
            Public Const UpdateLink As String = "\CompilerValue\UpdateLink"
            Public Const AboutLink As String = "\CompilerValue\AboutLink"

            Public Class License

                Public Const SetLicCreatedAtAlwaysToNOW As String = "\CompilerValue\License\SetLicCreatedAtAlwaysToNOW"

                Public Class Wizard

                    Public Const Enabled As String = "\CompilerValue\License\Wizard\Enabled"
                    Public Const XKYFile As String = "\CompilerValue\License\Wizard\XKYFile"
                    Public Const TrialPeriodXKYFile As String = "\CompilerValue\License\Wizard\TrialPeriodXKYFile"
                    Public Const DemoXKYFile As String = "\CompilerValue\License\Wizard\DemoXKYFile"
                    Public Const UseOnlyHttpRequests As String = "\CompilerValue\License\Wizard\UseOnlyHttpRequests"
                    Public Const AlternativeBrandIDs As String = "\CompilerValue\License\Wizard\AlternativeBrandIDs"
                    Public Const AlternativeXKY_1Enabled As String = "\CompilerValue\License\Wizard\AlternativeXKY_1Enabled"
                    Public Const AlternativeXKY_1File As String = "\CompilerValue\License\Wizard\AlternativeXKY_1File"
                    Public Const AlternativeXKY_1GUIDS As String = "\CompilerValue\License\Wizard\AlternativeXKY_1GUIDS"
                    Public Const AlternativeXKY_2Enabled As String = "\CompilerValue\License\Wizard\AlternativeXKY_2Enabled"
                    Public Const AlternativeXKY_2File As String = "\CompilerValue\License\Wizard\AlternativeXKY_2File"
                    Public Const AlternativeXKY_2GUIDS As String = "\CompilerValue\License\Wizard\AlternativeXKY_2GUIDS"
                    Public Const ParentTagStr As String = "\CompilerValue\License\Wizard\ParentTagStr"
                    Public Const ForceLicenseURLs As String = "\CompilerValue\License\Wizard\ForceLicenseURLs"
                    Public Const ForceLicenseURLsList As String = "\CompilerValue\License\Wizard\ForceLicenseURLsList"

                End Class

                Public Class Response

                    Public Class ResponseMethod

                        Public Const XMLLicense As String = "\CompilerValue\License\ResponseMethod\XMLLicense"

                    End Class

                End Class

            End Class

            Public Class LicenseValidation

                Public Const Enabled As String = "\CompilerValue\LicenseValidation\Enabled"

            End Class

            ''' <summary>
            ''' GROUP_NAME is a plain group label, not a backslash path like its sibling constants.
            ''' The Enabled path uses a lowercase "enabled" segment.
            ''' </summary>
            Public Class WelbevioSDK

                Public Const GROUP_NAME As String = "SDKSettings"

                Public Const [Enabled] As String = "\CompilerValue\WelbevioSDK\enabled"
                Public Const [MaxLines] As String = "\CompilerValue\WelbevioSDK\MaxLines"
                Public Const MaxProxies As String = "\CompilerValue\WelbevioSDK\MaxProxies"
                Public Const LIC_DEMO_MODE As String = "\CompilerValue\WelbevioSDK\LIC_DEMO_MODE"
            End Class

        End Class

        Public Class Media

            Public Class Wizard

                Public Const BandWidthURL As String = "\Media\Wizard\BandWidthURL"

            End Class

        End Class

        ''' <summary>
        ''' Inside Params this class hides the System namespace. Code written within Params that
        ''' needs framework types must qualify them as Global.System.
        ''' </summary>
        Public Class System

            Public Const IsDemoVersion As String = "\System\IsDemoVersion"
            Public Const TimeStampURL As String = "\System\TimeStampURL"
            Public Const MaxProxies As String = "\System\MaxProxies"
            Public Const ActivateParentInstanceWindowMessage As String = "\System\ActivateParentInstanceWindowMessage"
            Public Const OneInstanceMutexName As String = "\System\OneInstanceMutexName"

            Public Class Contacts

                Public Const ContactURLs As String = "\System\Contacts\ContactURLs"

            End Class

            Public Class Codecs

                ''' <summary>
                ''' The c and x prefixes exist because a VB identifier cannot start with a digit.
                ''' The path itself still ends in the bare number.
                ''' </summary>
                Public Const c1080 As String = "\System\Codecs\1080" ' iSAC

            End Class

            Public Class Videocodecs

                Public Const x1001 As String = "\System\Videocodecs\1001" 'VP8
                Public Const x1002 As String = "\System\Videocodecs\1002" 'H.264/AVC

            End Class

            Public Class Recording

                Public Const Autolocation As String = "\System\Recording\AutoLocation"
                Public Const UserLocation As String = "\System\Recording\UserLocation"

            End Class

        End Class

        Public Class WebApp

            Public Const ParamSalt As String = "\WebApp\ParamSalt"

        End Class

        Public Class OutlookPlugin

            Public Const NoLicenseURL As String = "\OutlookPlugin\NoLicenseURL"
            Public Const MaxVersion As String = "\OutlookPlugin\MaxVersion"
            Public Const IsLicensed As String = "\OutlookPlugin\IsLicensed"

        End Class

        Public Class Tapi

            Public Const TspVersion As String = "\Tapi\TspVersion"
            Public Const Enabled As String = "\Tapi\Enabled"

        End Class

        Public Class P2PEncryption

            Public Const Enabled As String = "\P2PEncryption\Enabled"

        End Class

        Public Class DesktopSharing

            Public Const Enabled As String = "\DesktopSharing\Enabled"

        End Class

        Public Class License

            Public Const CompanyName As String = "\License\CompanyName"
            Public Const CustomerNumber As String = "\License\CustomerNumber"
            Public Const FirstName As String = "\License\FirstName"
            Public Const LastName As String = "\License\LastName"
            Public Const CreatedAt As String = "\License\CreatedAt"
            Public Const TimeBomb As String = "\License\TimeBomb"
            Public Const ValidDays As String = "\License\ValidDays"
            Public Const ActivationID As String = "\License\ActivationID"
            Public Const UnregisterConfig As String = "\License\UnregisterConfig"

            Public Class Wizard2

                Public Const Enabled As String = "\License\Wizard2\Enabled"
                Public Const Config As String = "\License\Wizard2\Config"

            End Class

            Public Class Validation

                Public Const Enabled As String = "\License\Validation\Enabled"
                Public Const LastValidationDate As String = "\License\Validation\LastValidationDate"
                Public Const ReadMe As String = "\License\Validation\ReadMe"
                Public Const SetDemoWithReachedCounter As String = "\License\Validation\SetDemoWithReachedCounter"
                Public Const StartRequestAfterXSec As String = "\License\Validation\StartRequestAfterXSec"
                Public Const UnsuccessfullRequestsCounter As String = "\License\Validation\UnsuccessfullRequestsCounter"
                Public Const UnsuccessfullRequestsLimit As String = "\License\Validation\UnsuccessfullRequestsLimit"
                Public Const ValidateURLs As String = "\License\Validation\ValidateURLs"

            End Class

        End Class

        ''' <summary>
        ''' This Validation root is separate from License.Validation. The paths under it start with
        ''' "\Response\", not "\License\".
        ''' </summary>
        Public Class Response

            Public Class Validation

                Public Const ComputerID As String = "\Response\Validation\ComputerID"
                Public Const ReadMe As String = "\Response\Validation\ReadMe"
                Public Const ValidateMessage As String = "\Response\Validation\ValidateMessage"
                Public Const ValidateShowMessage As String = "\Response\Validation\ValidateShowMessage"
                Public Const ValidateHTMLMessage As String = "\Response\Validation\ValidateHTMLMessage"
                Public Const ValidateHTMLMessageHeight As String = "\Response\Validation\ValidateHTMLMessageHeight"
                Public Const ValidateHTMLMessageWidth As String = "\Response\Validation\ValidateHTMLMessageWidth"
                Public Const ValidateStatus As String = "\Response\Validation\ValidateStatus"

            End Class

        End Class

        ''' <summary>
        ''' All three Updates paths also appear in BrandParams, so removing one here would break
        ''' that array's initializer.
        ''' </summary>
        Public Class Updates
            Public Const Enabled As String = "\Updates\Enabled"
            Public Const VersionApplication As String = "\Updates\VersionApplication"
            Public Const VersionUpdater As String = "\Updates\VersionUpdater"
        End Class

        Public Class Updates2
            Public Const UpdateStr As String = "\Updates2\UpdateStr"
            Public Const Config As String = "\Updates2\Config"
        End Class

        Public Class ProjectSpecial
            Public Class ACSAuth
                Public Const Enabled As String = "\ProjectSpecial\ACSAuth\Enabled"
                Public Const Username As String = "\ProjectSpecial\ACSAuth\Username"
                Public Const Password As String = "\ProjectSpecial\ACSAuth\Password"
                Public Const RememberPassword As String = "\ProjectSpecial\ACSAuth\RememberPassword"
                Public Class ErrorCode
                    Public Const FaultCode As String = "\ProjectSpecial\ACSAuth\ErrorCode\FaultCode"
                    Public Const FaultString As String = "\ProjectSpecial\ACSAuth\ErrorCode\FaultString"
                End Class
            End Class
        End Class
    End Class

    ''' <summary>
    ''' Each module id below has a matching path in Params with the same words. For example,
    ''' Tapi_Enabled matches Params.Tapi.Enabled and OutlookPlugin_IsLicensed matches
    ''' Params.OutlookPlugin.IsLicensed.
    ''' </summary>
    Public Class XWCG

        Public Enum xwcgModuleId

            ''' <summary>
            ''' Unknown is 0, so it is also the value of any xwcgModuleId that has not been
            ''' assigned.
            ''' </summary>
            Unknown = 0

            Tapi_Enabled = 101

            OutlookPlugin_IsLicensed = 201

            P2PEncryption_Enabled = 301

            DesktopSharing_Enabled = 401

        End Enum

        Public Class xwcgModule

            Public moduleId As xwcgModuleId
            Public moduleName As String

            ''' <summary>
            ''' The constructor stores both arguments as given. VB enums are not range-checked, so a
            ''' number with no named member is kept, and a null name stays null.
            ''' </summary>
            Public Sub New(ByVal _moduleId As xwcgModuleId, ByVal _moduleName As String)

                moduleId = _moduleId
                moduleName = _moduleName

            End Sub

        End Class

    End Class

    Public Class Licensing

        Public Const PhoneLicensingPublicKey As String = "YOUR_PHONE_LICENSING_KEY"

    End Class

    ''' <summary>
    ''' The codes are numbered explicitly with gaps, so existing numbers stay the same when new
    ''' members are added. A default ErrorTypes value is no_errors, because that member is 0.
    ''' </summary>
    Public Enum ErrorTypes

        no_errors = 0
        no_phone_Id_found_in_the_request = 1

        no_scheme_found_in_db = 2

        displayName_required_and_not_found = 3
        username_required_but_not_found = 4
        authUsername_required_but_not_found = 5
        password_required_but_not_found = 6

        no_account_found_in_db = 7
        no_condition_found_for_account = 8

        no_params_found = 11
        no_error_params_found = 12
        no_default_error_params_found = 13

        not_enough_licenses = 21

        expired_license = 23

        invalid_licence = 51
        expired_scheme = 61

        empty_scheme_guid = 111
        empty_computer_id = 115
        empty_license_key = 121
        wrong_license_key = 123
        license_has_been_deleted = 124
        license_key_does_not_match_to_scheme = 125
        license_is_not_active = 127
        no_phone_registered = 131
        phone_deregistered = 135
        phone_banned = 137

        license_for_lite_version = 151

        could_not_decrypt_str = 198

    End Enum

    Public Enum FormType

        [NotSet] = 0
        [Recording] = 6

    End Enum

    Public Enum MessageTypes

        ''' <summary>
        ''' MT_NotSet is an alias for the same -1, so ToString on -1 may return either name. No
        ''' member is 0, so an uninitialized MessageTypes holds 0, which matches no name, not
        ''' NotSet.
        ''' </summary>
        [NotSet] = -1
        MT_NotSet = [NotSet]

        GlobalError = 1

        NotAllowedToUseThisService = 2
        WrongPhoneID = 3
        NotEnoughLicenses = 4
        LicenceExpired = 5
        LicenceWillExpireSoon = 6
        NoActiveParameterSettingsFound = 7
        MandatorLicenseExpired = 8
        MandatorLicenceWillExpireSoon = 9

    End Enum

    ''' <summary>
    ''' Implicit numbering restarts after each explicit value, giving Params = 0, ErrorParams = 1,
    ''' EditorCustomParams = 9, CompilerValue = 10, PT_DeviceParams = 11 and PT_LookASideFile = 12.
    ''' </summary>
    Public Enum ParamsTypes

        Params
        ErrorParams

        EditorCustomParams = 9
        CompilerValue
        PT_DeviceParams
        PT_LookASideFile

    End Enum

    ''' <summary>
    ''' NotSet is 0 and also the default. The remaining members run from WindowsUser = 1 to
    ''' ComputerIPAddress = 5.
    ''' </summary>
    Public Enum PcInfoTypes

        [NotSet]

        WindowsUser
        WindowsWorkgroup
        WindowsDomain
        WindowsComputerName
        ComputerIPAddress

    End Enum

    ''' <summary>
    ''' NotSet is -1, so the remaining members start at Offline = 0. That makes an uninitialized
    ''' Polls value Offline, not NotSet.
    ''' </summary>
    Public Enum Polls

        [NotSet] = -1

        Offline
        Online
        Reload

    End Enum

    Public Enum XmlParamsTypes

        ''' <summary>
        ''' The members before CDATA run from 0 to 5. After CDATA = 9, numbering continues with
        ''' NoControl = 10 through TextSeparator = 13.
        ''' </summary>
        NotSet

        TextBox
        CheckBox
        DropDownList
        Password
        TextBoxFile

        ' needed for license creation
        CDATA = 9

        NoControl
        EmptySeparator
        LineSeparator
        TextSeparator

    End Enum

    ''' <summary>
    ''' Member names match the table names. The values are implicit positions from 0 to 56, so
    ''' inserting a member shifts every later value.
    ''' </summary>
    Public Enum dbTables

        ''' <summary>
        ''' For example, ninja_accounts is 0, ninja_params is 13 and ninja_keys_license_export is
        ''' 56. dbTables.ninja_params.ToString() returns "ninja_params".
        ''' </summary>
        ninja_accounts
        ninja_account_credentials
        ninja_agents
        ninja_autobackup
        ninja_configuration
        ninja_contact_groups
        ninja_contacts
        ninja_groups
        ninja_files
        ninja_forms
        ninja_logs
        ninja_messages
        ninja_message_editor
        ninja_params
        ninja_poll_counter
        ninja_poll_requests
        ninja_poll_messages
        ninja_poll_reload
        ninja_poll_incoming
        ninja_poll_incoming_month_distinct
        ninja_schemes
        ninja_app_settings
        ninja_db_logs
        ninja_xwcg_params
        ninja_xwcg_modules
        ninja_keys_license_api_ip_restrictions
        ninja_keys_license_codes
        ninja_keys_license_codes_phoneids
        ninja_keys_license_codes_params
        ninja_keys_license_codes_logs
        ninja_keys_request_customers
        ninja_keys_request_license
        ninja_keys_request_license_history
        ninja_keys_request_license_calculation
        ninja_keys_request_license_calculation_updates
        ninja_keys_request_license_calculation_cancellations
        ninja_keys_request_license_calculation_hardcopy
        ninja_keys_license_pricing
        ninja_keys_license_error_logs
        license_check_yoda
        sync_phoneids_deletes
        sync_phoneids_updates
        logs_poll_force_demo
        ninja_xml_profiles_system
        ninja_brands
        ninja_profiles
        ninja_scripts
        ninja_translations
        GUI_ImportExport
        GUI_ImportExportSQL
        GUI_ImportExportXSQL
        ninja_keys_license_activation
        ninja_keys_instances
        tb_phone_licenses
        tb_shop_licenses_log
        tb_click_to_load_configuration
        ninja_keys_license_export
    End Enum


    ''' <summary>
    ''' PrimaryServer is 0 and FallbackServer is 1, so an unassigned value of this enum is
    ''' PrimaryServer.
    ''' </summary>
    Public Enum fetchUrlSequence
        PrimaryServer
        FallbackServer
    End Enum


    ''' <summary>
    ''' AutoprovURL is 0 and AutoprovBaseURL is 1. ToString gives these exact member names.
    ''' </summary>
    Public Enum paramsVariables
        AutoprovURL
        AutoprovBaseURL
    End Enum

End Class
