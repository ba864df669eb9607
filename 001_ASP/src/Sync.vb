Imports HelpersAutoprov
Imports AutoprovLibs
Imports HelpersObnorelPublic
Imports System.Web

#Region "SYNC services for AutoProv"

''' <summary>
''' Forwards sync requests to dbSync.PhoneLicensing.
''' </summary>
Friend Class Sync

    ''' <summary>
    ''' Hands the license, stream and length to ReceiveSyncRequest, then streams that call's result
    ''' back using the license's saltKey.
    ''' </summary>
    Friend Shared Sub ManageSync(xLicense As XLicense.Lic, requestInputStream As System.IO.Stream, contentLength As Integer)
        Dim syncResponse As AutoprovLibs.v2.Structures.Sync.SyncResponse = dbSync.PhoneLicensing.ReceiveSyncRequest(xLicense, requestInputStream, contentLength)
        dbSync.PhoneLicensing.StreamSyncResponse(syncResponse, xLicense.saltKey)
    End Sub

End Class

#End Region
