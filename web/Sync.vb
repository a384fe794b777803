''' <summary>
''' The receiving side of the licence sync (services.aspx?sync_lic).
''' </summary>
Public Class Sync

    ''' <summary>
    ''' Answers the posted SyncRequest with the encrypted SyncResponse: the licence rows changed
    ''' since its time stamp, or the errors.
    ''' </summary>
    Public Shared Sub ManageSync(inputStream As System.IO.Stream, contentLength As Integer)
        HelpersAutoprov.dbSync.PhoneLicensing.StreamSyncResponse(HelpersAutoprov.dbSync.PhoneLicensing.ReceiveSyncRequest(inputStream, contentLength))
    End Sub

End Class
