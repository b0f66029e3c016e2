Imports Microsoft.VisualBasic
Imports Newtonsoft.Json
Imports HelpersObnorelPublic.Common
Imports HelpersObnorelPublic.Crypt
Imports HelpersObnorelPublic.Crypt.MD5
Imports HelpersObnorelPublic.Data
Imports HelpersObnorelPublic.XML
Imports AutoprovLibs.v1

''' <summary>
''' Serves a provisioning request for a device. It decrypts the request's parameters, looks up the
''' provisioning profile, checks the device's license and returns a license XML document, encrypted
''' unless the caller asked for clear XML. ResponsePage stores the current request and response in
''' shared fields, then builds a QueryString that parses and validates everything and collects
''' failures in its Exceptions list. It then branches to either the error writer or the license
''' writer. Both writers end in ResponseXML, which reuses the AES key and IV that QueryString
''' derived from the session id and the profile's import key.
''' </summary>
Public Class global_quickvalidation

#Region " QueryString Class "

    ''' <summary>
    ''' Parses and validates one request entirely in its constructor. Callers check Exceptions
    ''' afterward rather than catching, since every failure, unexpected ones included, is recorded
    ''' there and the constructor returns early on the fatal ones.
    ''' </summary>
    Private Class QueryString
        ''' <summary>
        ''' Set only once a valid profile with an import key was found; ResponseXML reuses them to
        ''' encrypt the reply.
        ''' </summary>
        Friend Salt_AES_IV As String
        Friend Salt_AES_KEY As String
        Friend SkipLicenseDateCheck As Boolean
        Friend Profile As AutoprovLibs.v2.Structures.AutoprovProfile
        ''' <summary>
        ''' Failures accumulate here in order. The checks after decryption add entries without
        ''' exiting, so one request can yield several.
        ''' </summary>
        Friend Exceptions As New List(Of qsException)

        Friend SchemeGUID As String
        Friend LicenseKey As String 'AndroidID
        Friend LICID As String
        Friend PreviousLicID As String
        Friend CustomerNumber As String

        Friend BrandID As Integer
        Friend BuildNumber As Integer
        Friend IsDemo As Boolean

        ''' <summary>
        ''' Parsed from the decrypted payload; when True, ResponseXML writes the document
        ''' unencrypted.
        ''' </summary>
        Friend ResponseClearXML As Boolean

        ''' <summary>
        ''' Reads the shared requ field, so ResponsePage must assign it before constructing this
        ''' object.
        ''' </summary>
        Friend Sub New()
            Try

                ' A "+" in a query string is decoded to a space, which would corrupt the encrypted
                ' text; turning spaces back into "+" restores it.
                Dim qsPar_str As String = Replace(requ.Params("str"), " ", "+")
                Dim qsPar_sch As String = requ.Params("sch")
                Dim qsPar_guid As String = requ.Params("sessionid")

                If String.IsNullOrEmpty(qsPar_guid) Then
                    Me.Exceptions.Add(New qsException(ExceptionCode.session_id_not_defined_in_query_string, Nothing))
                    Exit Sub
                End If
                If String.IsNullOrEmpty(qsPar_sch) Then
                    Me.Exceptions.Add(New qsException(ExceptionCode.scheme_guid_not_defined_in_query_string, Nothing))
                    Exit Sub
                End If

                Dim fromDB As Boolean = False
                Dim validProfile As Boolean
                ' The profile lookup runs at most twice. The first pass uses what GetProfile
                ' returns as is. If that gives no valid profile and the database is reachable, the
                ' AppVarName_Profiles application variable is set to True and the lookup repeats.
                ' fromDB ends the loop after that second pass, whatever its result.
                Do
                    Me.Profile = HelpersAutoprov.Profiles.GetProfile(qsPar_sch)

                    validProfile = False
                    If Me.Profile IsNot Nothing Then
                        ' A profile is valid when its scheme has a GUID, is active, and has a
                        ' validUntil either in year 1899 or not earlier than yesterday. And/Or do
                        ' not short-circuit, so every part is evaluated; an exception here lands
                        ' in the catch below.
                        validProfile = ((Not String.IsNullOrEmpty(Me.Profile.Scheme.GUID)) And Me.Profile.Scheme.active) And
                                        (Me.Profile.Scheme.validUntil.Year = 1899 Or Me.Profile.Scheme.validUntil > Today.AddDays(-1))
                    End If

                    If validProfile OrElse fromDB Then Exit Do

                    If Not HelpersObnorelPublic.SQL2.DbIsAccessible() Then
                        Me.Exceptions.Add(New qsException(ExceptionCode.db_is_not_accessible, Nothing))
                        Exit Sub
                    Else
                        HelpersAutoprov.Application.SetApplicationGlobalVariable("AppVarName_Profiles", True)
                        fromDB = True
                    End If
                Loop

                If Not validProfile Then
                    Me.Exceptions.Add(New qsException(ExceptionCode.profile_not_found_or_no_active_profile_found, Nothing))
                    Exit Sub
                End If

                ' The "\WebApp\XMLImportKey" value is the profile secret that, together with the
                ' session id, forms the AES key; without it nothing can be decrypted.
                Dim paramsSalt As HelpersAutoprov.PhoneParams.AprParam = Me.Profile.AprParams.Find(Function(x) x.Name = "\WebApp\XMLImportKey")
                If paramsSalt Is Nothing OrElse String.IsNullOrEmpty(paramsSalt.Value) Then
                    Me.Exceptions.Add(New qsException(ExceptionCode.salt_xmlimportkey_not_defined, Nothing))
                    Exit Sub
                End If

                ' The IV is the first 16 of the 32 hex characters of the session id's MD5. The key
                ' is the full 32-character MD5 hex of that IV followed by the salt. Both sides can
                ' derive them from the session id and import key, so neither travels in the
                ' request.
                Me.Salt_AES_IV = MD5Hash(qsPar_guid, MD5Format.Hex).Substring(0, 16)
                Me.Salt_AES_KEY = MD5Hash(Me.Salt_AES_IV & paramsSalt.Value, MD5Format.Hex)
                Dim aesCrypt As New AES(Me.Salt_AES_KEY, Me.Salt_AES_IV, 256, Security.Cryptography.CipherMode.CBC, Text.Encoding.UTF8)

                Dim decrypted As String = aesCrypt.DecryptData(qsPar_str)
                ' The plaintext is a ';'-separated list mapped onto qsParamsStr's properties.
                Dim objParams As qsParamsStr = QueryStringToObject(Of qsParamsStr)(decrypted, ";")

                ' An empty licid after the first parse is taken to mean the plaintext was itself
                ' Base64-encoded, so it is decoded once and parsed again. If licid is still empty,
                ' the check further down reports it.
                If String.IsNullOrEmpty(objParams.licid) Then
                    decrypted = Base64Decode(decrypted, Base64Coding.UTF8)
                    objParams = QueryStringToObject(Of qsParamsStr)(decrypted, ";")
                End If

                Me.SchemeGUID = objParams.tagstr
                Me.LicenseKey = objParams.aid
                Me.LICID = objParams.licid
                Me.PreviousLicID = objParams.prevlicid
                Me.CustomerNumber = objParams.customernumber

                ' A missing or non-numeric value leaves the field at 0, since the TryParse result
                ' is ignored.
                Integer.TryParse(objParams.brandid, Me.BrandID)
                Integer.TryParse(objParams.buildnumber, Me.BuildNumber)
                ' Accepts a value equal to True or "1"; anything else, including a missing value,
                ' gives False.
                Me.IsDemo = StringsEqual(objParams.isdemo, True) Or StringsEqual(objParams.isdemo, "1")

                Me.ResponseClearXML = StringsEqual(objParams.responseclearxml, True) Or StringsEqual(objParams.responseclearxml, "1")

                ' The scheme GUID inside the encrypted payload must equal the plain sch parameter,
                ' tying the ciphertext to the scheme it was requested for.
                If Not String.Equals(Me.SchemeGUID, qsPar_sch) Then Me.Exceptions.Add(New qsException(ExceptionCode.scheme_guid_in_qs_does_not_match_with_encrypted_data, Nothing))
                If String.IsNullOrEmpty(Me.LicenseKey) Then Me.Exceptions.Add(New qsException(ExceptionCode.phone_id_not_defined_in_encrypted_data, Nothing))
                If String.IsNullOrEmpty(Me.LICID) Then Me.Exceptions.Add(New qsException(ExceptionCode.license_key_not_defined_in_encrypted_data, Nothing))

            Catch ex As Exception
                ' Any unexpected error, including a failed decryption, becomes a
                ' try_catch_exception entry carrying the original exception, which DoResponseError
                ' renders with its inner chain.
                Me.Exceptions.Add(New qsException(ExceptionCode.try_catch_exception, ex))
            End Try
        End Sub
#Region "qsParamsStr"
        ''' <summary>
        ''' All properties are strings, even the numeric and flag values; conversion into typed
        ''' fields happens in the constructor.
        ''' </summary>
        Friend Class qsParamsStr
            ' aid;licid;prevlicid;customernumber;tagstr;brandid;buildnumber;isdemo;responseclearxml

            Public Property aid() As String
            Public Property licid() As String
            Public Property prevlicid() As String
            Public Property customernumber() As String
            Public Property tagstr() As String
            Public Property brandid() As String
            Public Property buildnumber() As String
            Public Property isdemo() As String
            Public Property responseclearxml() As String

        End Class
#End Region
#Region "qsException"
        ''' <summary>
        ''' One reported failure. exCode holds the enum's numeric value and exMessage its member
        ''' name from Enum.GetName; both are written as attributes of an Exception node.
        ''' </summary>
        Friend Class qsException
            Friend exCode As Integer
            Friend exMessage As String
            Friend innerException As Exception
            Public Sub New(code As ExceptionCode, ex As Exception)
                Me.exCode = code
                Me.exMessage = [Enum].GetName(GetType(ExceptionCode), code)
                Me.innerException = ex
            End Sub
        End Class
#End Region

        ''' <summary>
        ''' Codes are grouped by numeric range: 1xxx for request and profile lookup, 2xxx for
        ''' profile settings, 3xxx for the decrypted payload and 5xxx for the license template. The
        ''' number is what clients see in the code attribute.
        ''' </summary>
        Friend Enum ExceptionCode
            try_catch_exception = 1001
            query_string_should_not_be_empty_dude = 1013
            scheme_guid_not_defined_in_query_string = 1063
            session_id_not_defined_in_query_string = 1075

            db_is_not_accessible = 1081
            profile_not_found_or_no_active_profile_found = 1091
            salt_xmlimportkey_not_defined = 1095

            empty_scheme_guid = 2013
            profile_not_found = 2021
            profile_has_no_brand_id_defined = 2211
            profile_defined_brand_id_is_0 = 2213
            profile_has_no_param_salt_defined = 2231

            scheme_guid_not_defined_in_encrypted_data = 3465
            scheme_guid_and_tagstr_do_not_match = 3467
            brand_id_not_defined_in_encrypted_data = 3471
            license_key_not_defined_in_encrypted_data = 3481
            phone_id_not_defined_in_encrypted_data = 3483

            scheme_guid_in_qs_does_not_match_with_encrypted_data = 3581
            brand_id_in_qs_does_not_match_with_encrypted_data = 3581

            CompilerValue_License_Wizard_LicenseXML_not_defined = 5121
            CompilerValue_License_Wizard_LicenseXML_file_not_accessible = 5125
            CompilerValue_License_Wizard_LicenseXML_xml_loading_error = 5129
            CompilerValue_License_Wizard__Strore_License_node_does_not_exist = 5351
            CompilerValue_License_Wizard__Store_System_IsDemoVersion_node_does_not_exist = 5355
        End Enum
    End Class

#End Region

    ''' <summary>
    ''' Shared fields assigned on each call to ResponsePage; the QueryString constructor reads requ.
    ''' </summary>
    Private Shared resp As Web.HttpResponse
    Private Shared requ As Web.HttpRequest

    ''' <summary>
    ''' The header is added before any output, so it appears on both error and success replies.
    ''' </summary>
    Public Shared Sub ResponsePage()
        requ = Web.HttpContext.Current.Request
        resp = Web.HttpContext.Current.Response

        resp.Headers.Add("melvarex_provisioning", "valid")

        ' Construction does all parsing. A non-empty Exceptions list means the license logic is
        ' skipped entirely.
        Dim Qstring As New QueryString

        If Qstring.Exceptions.Count > 0 Then
            DoResponseError(Qstring)
        Else
            DoResponseXML(Qstring)
        End If
    End Sub


#Region " XML Response "

    ''' <summary>
    ''' Overload used by DoResponseXML: appends one more failure to those already collected and
    ''' renders the whole list.
    ''' </summary>
    Private Shared Sub DoResponseError(QS As QueryString, exCode As QueryString.ExceptionCode, innerException As Exception)
        QS.Exceptions.Add(New QueryString.qsException(exCode, innerException))
        DoResponseError(QS)
    End Sub

    ''' <summary>
    ''' Builds a Cloud_Provisioning document with one Exception node per entry, in the order they
    ''' were added. It then sends it through ResponseXML, so errors take the same output path as
    ''' successful replies.
    ''' </summary>
    Private Shared Sub DoResponseError(QS As QueryString)
        Dim xmlDoc As Xml.XmlDocument = XmlBuilder.XmlInitXmlDoc("Cloud_Provisioning")
        ' The Exceptions node is attached to the second child node of the document returned by
        ' XmlInitXmlDoc.
        Dim xmlNodeExceptions As Xml.XmlNode = XmlBuilder.XmlAppendNode(xmlDoc, xmlDoc.ChildNodes(1), "Exceptions", "")

        For Each qsExcp As QueryString.qsException In QS.Exceptions
            Dim xmlAttrs As New List(Of XmlBuilder.XmlNodeAttribute)
            xmlAttrs.Add(New XmlBuilder.XmlNodeAttribute("code", qsExcp.exCode))
            xmlAttrs.Add(New XmlBuilder.XmlNodeAttribute("message", qsExcp.exMessage))

            Dim xmlnodeException As Xml.XmlNode = XmlBuilder.XmlAppendNode(xmlDoc, xmlNodeExceptions, "Exception", xmlAttrs, "")

            Dim lastExceptionNode As Xml.XmlNode = Nothing
            ' Walks the inner-exception chain, nesting each level under the previous
            ' InnerException node. Example: an error wrapping A, which wraps B, yields Exception >
            ' InnerException(A) > InnerException(B). The loop advances by overwriting
            ' qsExcp.innerException, so the entry no longer holds its original exception
            ' afterward.
            Do While qsExcp.innerException IsNot Nothing
                Dim innerAttrs As New List(Of XmlBuilder.XmlNodeAttribute)
                With innerAttrs
                    .Add(New XmlBuilder.XmlNodeAttribute("Message", qsExcp.innerException.Message))
                    .Add(New XmlBuilder.XmlNodeAttribute("StackTrace", qsExcp.innerException.StackTrace))
                End With

                Dim xmlNode_toConnect As Xml.XmlNode = xmlnodeException
                If lastExceptionNode IsNot Nothing Then xmlNode_toConnect = lastExceptionNode

                lastExceptionNode = XmlBuilder.XmlAppendNode(xmlDoc, xmlNode_toConnect, "InnerException", innerAttrs, "")
                qsExcp.innerException = qsExcp.innerException.InnerException
            Loop

        Next

        ResponseXML(xmlDoc, QS.ResponseClearXML, QS.Salt_AES_IV, QS.Salt_AES_KEY)

    End Sub

    ''' <summary>
    ''' Builds a flat Params list from the parsed request fields instead of the license template;
    ''' ResponsePage does not call it.
    ''' </summary>
    <Obsolete>
    Private Shared Sub DoResponseXML_OBSOLETE(QS As QueryString)
        Dim xmlDoc As Xml.XmlDocument = XmlBuilder.XmlInitXmlDoc("Cloud_Provisioning")
        Dim xmlNode As Xml.XmlNode = XmlBuilder.XmlAppendNode(xmlDoc, xmlDoc.ChildNodes(1), "Params", "")

        XmlBuilder.XmlAppendNode(xmlDoc, xmlNode, "Param", GetParamsAttributes("SchemeGUID", QS.SchemeGUID), "")
        XmlBuilder.XmlAppendNode(xmlDoc, xmlNode, "Param", GetParamsAttributes("Scheme.Description", QS.Profile.Scheme.Description), "")
        XmlBuilder.XmlAppendNode(xmlDoc, xmlNode, "Param", GetParamsAttributes("SchemeGUID", QS.LicenseKey), "")
        XmlBuilder.XmlAppendNode(xmlDoc, xmlNode, "Param", GetParamsAttributes("CustomerNumber", QS.CustomerNumber), "")
        XmlBuilder.XmlAppendNode(xmlDoc, xmlNode, "Param", GetParamsAttributes("LICID", QS.LICID), "")
        XmlBuilder.XmlAppendNode(xmlDoc, xmlNode, "Param", GetParamsAttributes("PreviousLicID", QS.PreviousLicID), "")

        XmlBuilder.XmlAppendNode(xmlDoc, xmlNode, "Param", GetParamsAttributes("BrandID", QS.BrandID), "")
        XmlBuilder.XmlAppendNode(xmlDoc, xmlNode, "Param", GetParamsAttributes("BuildNumber", QS.BuildNumber), "")
        XmlBuilder.XmlAppendNode(xmlDoc, xmlNode, "Param", GetParamsAttributes("IsDemo", QS.IsDemo), "")
        XmlBuilder.XmlAppendNode(xmlDoc, xmlNode, "Param", GetParamsAttributes("SkipLicenseDateCheck", QS.SkipLicenseDateCheck), "")

        ResponseXML(xmlDoc, QS.ResponseClearXML, QS.Salt_AES_IV, QS.Salt_AES_KEY)

    End Sub

    ''' <summary>
    ''' Builds the success reply. It loads the license template named by the profile, resolves the
    ''' device's license record, decides validity and fills the template with the record's data.
    ''' Each missing prerequisite ends in DoResponseError instead.
    ''' </summary>
    Private Shared Sub DoResponseXML(QS As QueryString)
        ' The value is a file path. Checking access before loading gives a missing file its own
        ' error code rather than a load exception.
        Dim cv_LicenseXML As String = HelpersAutoprov.PhoneParams.GetAprParamValue(QS.Profile.AprParams, "\CompilerValue\License\Wizard\LicenseXML")

        If String.IsNullOrEmpty(cv_LicenseXML) Then
            DoResponseError(QS, QueryString.ExceptionCode.CompilerValue_License_Wizard_LicenseXML_not_defined, Nothing)
            Exit Sub
        ElseIf Not HelpersObnorelPublic.InOut.FileIsAccessible(cv_LicenseXML) Then
            DoResponseError(QS, QueryString.ExceptionCode.CompilerValue_License_Wizard_LicenseXML_file_not_accessible, Nothing)
            Exit Sub
        End If

        Dim xmlDoc As New Xml.XmlDocument
        ' With no resolver, Load does not fetch external DTDs or entities referenced by the file.
        xmlDoc.XmlResolver = Nothing
        Try
            xmlDoc.Load(cv_LicenseXML)
        Catch ex As Exception
            DoResponseError(QS, QueryString.ExceptionCode.CompilerValue_License_Wizard_LicenseXML_xml_loading_error, ex)
            Exit Sub
        End Try

        ' Both nodes are required: License receives the record data and IsDemoVersion receives the
        ' validity verdict.
        Dim lic As Xml.XmlNode = xmlDoc.SelectSingleNode("/Store/License")
        Dim isDemoVersion As Xml.XmlNode = xmlDoc.SelectSingleNode("/Store/System/IsDemoVersion")

        If lic Is Nothing Then
            DoResponseError(QS, QueryString.ExceptionCode.CompilerValue_License_Wizard__Strore_License_node_does_not_exist, Nothing)
            Exit Sub
        End If

        If isDemoVersion Is Nothing Then
            DoResponseError(QS, QueryString.ExceptionCode.CompilerValue_License_Wizard__Store_System_IsDemoVersion_node_does_not_exist, Nothing)
            Exit Sub
        End If



        Dim dbTableKeysLicenseCodes As String = HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_keys_license_codes)
        Dim dbTableKeysLicense As String = HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_keys_license)
        Dim dbTableServerResponses As String = HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ninja_keys_license_codes_serverresponses)

        ' The trial period is never shorter than 7 days: a scheme with 3 gives 7, one with 30
        ' keeps 30.
        Dim trialDays As Integer = Math.Max(QS.Profile.Scheme.trialDays, 7)

        Dim lKey As New KeysLicense(trialDays, "YOUR_LICENSE_KEY", dbTableKeysLicenseCodes, dbTableKeysLicense, dbTableServerResponses)
        Dim apJuggler As New KeysLicense.Autoprovisioning

        Dim loopped As Boolean = False
        Dim jk As KeysLicense.Autoprovisioning.JugglerKey
        ' The record is accepted only if it has a license key and already lists this LICID among
        ' its phone ids. Otherwise licenses for this license key are synced once via SyncLicenses
        ' (up to 5 records) and the lookup repeats. After that second try the loop exits whatever
        ' it found, so jk may still lack a key or the phone.
        Do
            jk = apJuggler.GetJugglerKey(QS.LicenseKey, QS.LICID, String.Empty, QS.PreviousLicID)

            If Not String.IsNullOrEmpty(jk.LicenseKey) AndAlso jk.PhoneIDs.Count > 0 AndAlso jk.PhoneIDs.Find(Function(p) p.PhoneId = QS.LICID) IsNot Nothing Then
                Exit Do
            End If

            If loopped Then Exit Do
            loopped = True
            Dim dbConfig As AutoprovLibs.v2.Structures.Config = AutoprovLibs.v2.Config.GetConfig(False, 0)
            Dim maxRecords As Integer = 5
            ' Connection object read from application state under AppVarName_License.
            Dim licConnection As AutoprovLibs.ServerLicense.Lic = CType(Web.HttpContext.Current.Application("AppVarName_License"), AutoprovLibs.ServerLicense.Lic)

            HelpersAutoprov.dbSync.PhoneLicensing.SyncLicenses(licConnection, dbConfig, maxRecords, HelpersAutoprov.Enums.Sync.RequestType.LicensingGetValidLicensesByID, QS.LicenseKey)
        Loop

        Dim lic_isInvalid As Boolean = False

        ' Any of these makes the license invalid: deleted, inactive, or a validUntil after year
        ' 1899 that is before today. A validUntil in year 1899 or earlier never fails this check.
        If jk.Deleted Then lic_isInvalid = True
        If Not jk.IsActive Then lic_isInvalid = True
        If jk.ValidUntil.Year > 1899 And jk.ValidUntil < Today Then lic_isInvalid = True

        If Not lic_isInvalid Then
            ' A phone not yet on the record is registered without a seat check. A known phone is
            ' refused when other phones with status 0 already fill LicenseCounter: with a counter
            ' of 3, two such phones leave room, while three make the license invalid. A known
            ' phone with nonzero status that fits is registered again.
            Dim phone As KeysLicense.Autoprovisioning.JugglerKey.JugglerKeyPhoneID = jk.PhoneIDs.Find(Function(p) p.PhoneId = QS.LICID)
            If phone Is Nothing Then
                apJuggler.RegPhone(jk, QS.LICID, "", "")
            Else
                'phone exists
                Dim phoneOnline As Integer = jk.PhoneIDs.FindAll(Function(p) p.PhoneId <> QS.LICID And p.PhoneStatus = 0).Count
                If phoneOnline >= jk.LicenseCounter Then
                    lic_isInvalid = True
                Else
                    If phone.PhoneStatus <> 0 Then apJuggler.RegPhone(phone.GUID, jk.LicenseKey, QS.LICID, True)
                End If
            End If
        End If

        ' The verdict is written as "True" or "False", so an invalid license is reported as a demo
        ' version rather than as an error.
        isDemoVersion.InnerText = lic_isInvalid.ToString

        'END license control
        Dim x As Xml.XmlNode
        ' An XPath starting with // searches the whole document, not just under License, and takes
        ' the first match. Nodes the template lacks are simply not filled.
        x = lic.SelectSingleNode("//ActivationID")
        If x IsNot Nothing Then x.InnerText = jk.LicenseKey

        x = lic.SelectSingleNode("//CreatedAt")
        ' The format yields date and time with a literal T separator between them.
        If x IsNot Nothing Then x.InnerText = Format(jk.LicenseDate, "yyyy-MM-ddTHH:mm:ss")

        x = lic.SelectSingleNode("//TimeBomb")
        If x IsNot Nothing Then x.InnerText = Format(jk.ValidUntil, "yyyy-MM-ddTHH:mm:ss")

        x = lic.SelectSingleNode("//CustomerNumber")
        If x IsNot Nothing Then x.InnerText = jk.CustomerNumber

        x = lic.SelectSingleNode("//FirstName")
        If x IsNot Nothing Then x.InnerText = jk.Firstname

        x = lic.SelectSingleNode("//LastName")
        If x IsNot Nothing Then x.InnerText = jk.Lastname

        x = lic.SelectSingleNode("//CompanyName")
        If x IsNot Nothing Then x.InnerText = jk.Company

        ResponseXML(xmlDoc, QS.ResponseClearXML, QS.Salt_AES_IV, QS.Salt_AES_KEY)
    End Sub
#End Region

    ''' <summary>
    ''' When clear XML is requested, the document is written directly. Otherwise the indented XML
    ''' text is encrypted with AES-256-CBC using the IV and key derived from the session id, so the
    ''' client decrypts with the same derivation.
    ''' </summary>
    Private Shared Sub ResponseXML(ByVal xmlDoc As Xml.XmlDocument, responseClearXml As Boolean, ByVal AES_IV As String, ByVal AES_KEY As String)
        If responseClearXml Then
            XmlBuilder.XmlResponseToPage(xmlDoc, False)
            Exit Sub
        End If

        Dim strXML As String = Converts.IndentXML(xmlDoc)

        Dim aesCrypt As New AES(AES_KEY, AES_IV, 256, Security.Cryptography.CipherMode.CBC, Text.Encoding.UTF8)
        Dim encrypted As String = aesCrypt.EncryptData(strXML)

        HelpersObnorelPublic.HTTP.ResponseString(encrypted)
    End Sub

    ''' <summary>
    ''' Pairs a name and value as attributes for one Param node; only DoResponseXML_OBSOLETE uses
    ''' it, and its Integer and Boolean arguments are converted to String on the way in.
    ''' </summary>
    Private Shared Function GetParamsAttributes(ByVal paramName As String, ByVal paramValue As String) As List(Of XmlBuilder.XmlNodeAttribute)
        Dim nodeAttributes As New List(Of XmlBuilder.XmlNodeAttribute)
        With nodeAttributes
            .Add(New XmlBuilder.XmlNodeAttribute("name", paramName))
            .Add(New XmlBuilder.XmlNodeAttribute("value", paramValue))
        End With
        Return nodeAttributes
    End Function
End Class
