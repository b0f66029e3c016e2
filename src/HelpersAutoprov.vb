' The program's own helpers behind the page: profiles, application variables, parameters, table names, licence sync.
Namespace HelpersAutoprov

    ''' <summary>
    ''' Profiles are read from the database by LoadProfiles, cached in application state by
    ''' SetApplicationGlobalVariable and served from that cache by GetProfile.
    ''' </summary>
    Public Class Profiles
        ' the profile from the application variable "AppVarName_Profiles", or Nothing
        Public Shared Function GetProfile(schemeGuid As String) As AutoprovLibs.v2.Structures.AutoprovProfile
            ' Reads only the cache and never loads it, so a scheme added to the database after the
            ' cache was filled stays unseen until the cache is refilled with reload True.
            Dim list As List(Of AutoprovLibs.v2.Structures.AutoprovProfile) = Web.HttpContext.Current.Application("AppVarName_Profiles")
            If list Is Nothing Then Return Nothing
            ' The first profile whose Scheme.GUID equals schemeGuid, or Nothing when none does.
            Return list.Find(Function(p) p.Scheme.GUID = schemeGuid)
        End Function

        ' every scheme with its parameters, from the database
        Friend Shared Function LoadProfiles() As List(Of AutoprovLibs.v2.Structures.AutoprovProfile)
            ' One query for the schemes, then one query per scheme for its parameters.
            Dim list As New List(Of AutoprovLibs.v2.Structures.AutoprovProfile)
            Dim tableParams As String = DB.GetTableName(AutoprovLibs.v1.AutoprovConsts.dbTables.autoprov_params)
            For Each row As DataRow In HelpersObnorelPublic.SQL2.GetDataTable("SELECT * FROM " & DB.GetTableName(AutoprovLibs.v1.AutoprovConsts.dbTables.autoprov_schemes)).Rows
                Dim profile As New AutoprovLibs.v2.Structures.AutoprovProfile
                With profile.Scheme
                    .GUID = row("GUID")
                    .Description = row("Description")
                    .active = row("active")
                    .validUntil = row("validUntil")
                    .trialDays = row("trialDays")
                End With
                ' Parameters are matched by scheme GUID and kept in the order the database returns
                ' them.
                For Each param As DataRow In HelpersObnorelPublic.SQL2.GetDataTable("SELECT Name, Value FROM " & tableParams & " WHERE scheme = @scheme", "@scheme", profile.Scheme.GUID).Rows
                    profile.AprParams.Add(New PhoneParams.AprParam With {.Name = param("Name"), .Value = param("Value")})
                Next
                list.Add(profile)
            Next
            Return list
        End Function
    End Class

    Public Class Application
        ' fills the application variable when it is empty or reload is True
        Public Shared Sub SetApplicationGlobalVariable(name As String, reload As Boolean)
            Dim state As Web.HttpApplicationState = Web.HttpContext.Current.Application
            If state(name) IsNot Nothing And Not reload Then Exit Sub

            ' Names other than these two leave the variable as it was.
            Select Case name
                Case "AppVarName_Profiles"
                    state(name) = Profiles.LoadProfiles()
                Case "AppVarName_License"
                    ' Each fill builds a new Lic, replacing the previous one.
                    state(name) = New AutoprovLibs.ServerLicense.Lic
            End Select
        End Sub
    End Class

    Public Class PhoneParams
        Public Class AprParam
            Public Name As String
            Public Value As String
        End Class

        Public Shared Function GetAprParamValue(params As List(Of AprParam), name As String) As String
            ' Takes the first parameter with that name; a missing one gives "", the same as an
            ' empty value.
            Dim param As AprParam = params.Find(Function(p) p.Name = name)
            If param Is Nothing Then Return ""
            Return param.Value
        End Function
    End Class

    Public Class DB
        Public Shared Function GetTableName(table As AutoprovLibs.v1.AutoprovConsts.dbTables) As String
            ' Gives the member's name; for example, dbTables.autoprov_params gives
            ' "autoprov_params".
            Return table.ToString()
        End Function
    End Class

    Public Class dbSync
        Public Class PhoneLicensing
            ' asks the central licence server for up to maxRecords valid licences of the key; gives back its answer
            Public Shared Function SyncLicenses(lic As AutoprovLibs.ServerLicense.Lic, config As AutoprovLibs.v2.Structures.Config, maxRecords As Integer, requestType As Enums.Sync.RequestType, licenseKey As String) As List(Of AutoprovLibs.v2.Structures.Sync.SyncResult)
                ' Hands the request straight to lic.Request, with maxRecords moved to the last
                ' argument; the answer is whatever the server object returns.
                Return lic.Request(requestType, licenseKey, maxRecords)
            End Function
        End Class
    End Class

    Namespace Enums.Sync
        Public Enum RequestType
            LicensingGetValidLicensesByID
        End Enum
    End Namespace

End Namespace
