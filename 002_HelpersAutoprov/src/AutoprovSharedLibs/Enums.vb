Namespace AutoprovSharedLibs

    Public Class Enums

        Public Class Services

            ''' <summary>
            ''' The services of services.aspx. The member names are the wire protocol: the first
            ''' query-string value (or a bare key such as "?Timestamp") is parsed as a member name,
            ''' ignoring case (HelpersAutoprov.Service.GetServiceType), and
            ''' HelpersAutoprov.Services.BuildServiceURL writes the name back. No query string
            ''' gives NotSet, an unknown name UnknownService. Values are positional, so add new
            ''' services at the end of the first block.
            ''' The last block holds the older names that URLs built by this helper library still send. Each one is
            ''' an alias with the value of the service that answers it, so it lands in the same
            ''' Case of services.aspx:
            '''   sync_lic             = DataSyncManage   (dbSync.SendSyncRequest POSTs a SyncRequest;
            '''                                            Sync.ManageSync answers it)
            '''   check_master_license = CheckLicenseV2017 (the master-licence online check of
            '''                                            XLicense.LicMasterLicenseOnlineCheck and
            '''                                            v2 Consts.CloudLicense.MasterLicenseCheck;
            '''                                            answered by ResponseCheckMasterLicense_V2017)
            '''   unregister_phoneid   = UnregisterPhoneID (AutoprovConsts.Pages.Services_UnregisterConfig;
            '''                                            answered by API_v_1_8.ResponseUnregisterPhoneID)
            ''' Because they share values, [Enum].GetName may return the alias for those three
            ''' services; both names are understood by the receiving server.
            ''' </summary>
            Public Enum ServiceType
                NotSet = 0
                UnknownService

                Timestamp
                AppVersion
                CheckLicenseV2016
                CheckLicenseV2017
                ServerVariables
                DownloadSoftwarePack
                ReloadLicense
                DatabaseDump
                Test_Services
                DataSyncIncoming
                DataSyncManage
                DownloadFile
                ImportAccounts_v2016
                ImportCRMAccounts_v2017
                RequestLicense_v2016
                ReadCustomerLicenseKeys
                ActivationKey
                ActivatePreparingLicense
                ActivateLicense
                DeactivateLicense
                UnregisterLicense
                UnregisterPhoneID
                LicensePhoneIdList
                LicenseKeyList
                GetLog
                RequestCFU
                ReloadBrandParamSalts
                ReloadProfiles
                CheckProfiles
                DevTemp

                ' Application data reload interactions (HelpersAutoprov.Application.ReloadAutoprovApplicationData).
                License
                Profiles
                PollData
                BrandParamSalts

                ' HelpersAutoprov.Services.BuildServiceURL: the extra query string is the whole query.
                SendIpToWorld

                ' Older wire names (see above).
                sync_lic = DataSyncManage
                check_master_license = CheckLicenseV2017
                unregister_phoneid = UnregisterPhoneID
            End Enum

        End Class

    End Class

End Namespace
