' The program's own structures, table names and licence-key logic.
Namespace AutoprovLibs.v2.Structures
    ''' <summary>
    ''' One scheme with its name/value parameters; LoadProfiles builds one per scheme row, and
    ''' GetProfile picks one by Scheme.GUID.
    ''' </summary>
    Public Class AutoprovProfile
        Public Scheme As New Scheme
        Public AprParams As New List(Of HelpersAutoprov.PhoneParams.AprParam)
    End Class

    Public Class Scheme
        Public GUID As String
        Public Description As String
        Public active As Boolean
        Public validUntil As Date
        Public trialDays As Integer
    End Class

    Public Class Config
    End Class

    Namespace Sync
        Public Class SyncResult
        End Class
    End Namespace
End Namespace

Namespace AutoprovLibs.v2
    Public Class Config
        ''' <summary>
        ''' Every call builds a new Structures.Config, a class with no members.
        ''' </summary>
        Public Shared Function GetConfig(reload As Boolean, id As Integer) As Structures.Config
            Return New Structures.Config
        End Function
    End Class
End Namespace

Namespace AutoprovLibs.v1
    Public Class AutoprovConsts
        ''' <summary>
        ''' DB.GetTableName uses each member's name as the table name, so renaming a member changes
        ''' the table every query reads; the tests write these names into their SQL literally.
        ''' </summary>
        Public Enum dbTables
            autoprov_schemes
            autoprov_params
            ninja_keys_license
            ninja_keys_license_codes
            ninja_keys_license_codes_serverresponses
        End Enum
    End Class

    Public Class KeysLicense
        ' what the constructor is given, for Autoprovisioning
        Private Shared tableCodes As String
        ''' <summary>
        ''' Shared, so each KeysLicense that is built overwrites the table names that every
        ''' Autoprovisioning query concatenates into its SQL; one must be constructed before
        ''' GetJugglerKey or RegPhone runs.
        ''' </summary>
        Private Shared tableLicense As String

        Public Sub New(trialDays As Integer, licenseKey As String, tableCodes As String, tableLicense As String, tableServerResponses As String)
            KeysLicense.tableCodes = tableCodes
            KeysLicense.tableLicense = tableLicense
        End Sub

        Public Class Autoprovisioning
            Public Class JugglerKey
                Public LicenseKey As String = ""
                Public LicenseDate As Date
                Public ValidUntil As Date
                Public IsActive As Boolean
                Public Deleted As Boolean
                Public LicenseCounter As Integer
                Public CustomerNumber As String
                Public Firstname As String
                Public Lastname As String
                Public Company As String
                Public PhoneIDs As New List(Of JugglerKeyPhoneID)

                ''' <summary>
                ''' One registration row of the codes table; PhoneStatus is 0 for online and 1 for
                ''' offline, as the GUID overload of RegPhone writes it.
                ''' </summary>
                Public Class JugglerKeyPhoneID
                    Public GUID As String
                    Public PhoneId As String
                    Public PhoneStatus As Integer '0 = online
                End Class
            End Class

            ' the key with every phone registered under it; an unknown key gives an empty JugglerKey
            Public Function GetJugglerKey(licenseKey As String, phoneId As String, phoneName As String, previousPhoneId As String) As JugglerKey
                Dim jk As New JugglerKey
                Dim keys As DataTable = HelpersObnorelPublic.SQL2.GetDataTable("SELECT * FROM " & tableLicense & " WHERE LicenseKey = @key", "@key", licenseKey)
                If keys.Rows.Count = 0 Then Return jk

                ' Only the first matching row is read; any further rows with the same key are
                ' ignored.
                Dim row As DataRow = keys.Rows(0)
                With jk
                    ' Each column goes through VB's implicit conversion to the field's type, so a
                    ' NULL in any of these columns throws instead of leaving a default.
                    .LicenseKey = row("LicenseKey")
                    .LicenseDate = row("LicenseDate")
                    .ValidUntil = row("ValidUntil")
                    .IsActive = row("IsActive")
                    .Deleted = row("Deleted")
                    .LicenseCounter = row("LicenseCounter")
                    .CustomerNumber = row("CustomerNumber")
                    .Firstname = row("Firstname")
                    .Lastname = row("Lastname")
                    .Company = row("Company")
                End With

                ' Registrations are looked up by the stored jk.LicenseKey and added in the order
                ' the database returns them.
                For Each phoneRow As DataRow In HelpersObnorelPublic.SQL2.GetDataTable("SELECT GUID, PhoneId, PhoneStatus FROM " & tableCodes & " WHERE LicenseKey = @key", "@key", jk.LicenseKey).Rows
                    jk.PhoneIDs.Add(New JugglerKey.JugglerKeyPhoneID With {.GUID = phoneRow("GUID"), .PhoneId = phoneRow("PhoneId"), .PhoneStatus = phoneRow("PhoneStatus")})
                Next

                ' a registration under the previous phone ID moves to the new one
                Dim previous As JugglerKey.JugglerKeyPhoneID = jk.PhoneIDs.Find(Function(p) p.PhoneId = previousPhoneId)
                ' A move happens only when previousPhoneId is registered and phoneId is not, so a
                ' phone never gets a second row: with rows {phone-old}, phoneId phone-new and
                ' previousPhoneId phone-old, that row is rewritten to phone-new with its status
                ' kept; if phoneId equals previousPhoneId, the second Find hits and nothing
                ' changes.
                If previous IsNot Nothing AndAlso jk.PhoneIDs.Find(Function(p) p.PhoneId = phoneId) Is Nothing Then
                    HelpersObnorelPublic.SQL2.ExecuteNonQuery("UPDATE " & tableCodes & " SET PhoneId = @phone WHERE GUID = @guid", "@phone", phoneId, "@guid", previous.GUID)
                    ' The in-memory entry follows the database update so that the returned key
                    ' matches the table.
                    previous.PhoneId = phoneId
                End If
                Return jk
            End Function

            ' registers the phone under the key, online
            Public Sub RegPhone(jk As JugglerKey, phoneId As String, phoneName As String, phoneModel As String)
                ' Each call makes a fresh GUID and looks nothing up first, so registering a phone
                ' that is already in the list adds a second row.
                Dim phone As New JugglerKey.JugglerKeyPhoneID With {.GUID = Guid.NewGuid().ToString(), .PhoneId = phoneId, .PhoneStatus = 0}
                HelpersObnorelPublic.SQL2.ExecuteNonQuery("INSERT INTO " & tableCodes & " (GUID, LicenseKey, PhoneId, PhoneStatus) VALUES (@guid, @key, @phone, 0)", "@guid", phone.GUID, "@key", jk.LicenseKey, "@phone", phoneId)
                ' Added to jk after the insert, so callers holding jk see the phone without
                ' reloading.
                jk.PhoneIDs.Add(phone)
            End Sub

            ' sets the registration online again
            Public Sub RegPhone(guid As String, licenseKey As String, phoneId As String, online As Boolean)
                ' The row is picked by GUID alone; online True writes status 0, and False writes
                ' 1.
                HelpersObnorelPublic.SQL2.ExecuteNonQuery("UPDATE " & tableCodes & " SET PhoneStatus = @status WHERE GUID = @guid", "@status", If(online, 0, 1), "@guid", guid)
            End Sub
        End Class
    End Class
End Namespace
