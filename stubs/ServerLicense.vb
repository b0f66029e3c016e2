' Stand-in for the connection to the central licence server, which can't be had here:
' it always refuses, answering no licence.

Namespace AutoprovLibs.ServerLicense
    Public Class Lic
        Public Function Request(requestType As HelpersAutoprov.Enums.Sync.RequestType, licenseKey As String, maxRecords As Integer) As List(Of AutoprovLibs.v2.Structures.Sync.SyncResult)
            Return New List(Of AutoprovLibs.v2.Structures.Sync.SyncResult)
        End Function
    End Class
End Namespace
