' Drives the page through the handler that Web.config registers, against the database of ./run test.
Public Class QuickValidationTests
    Private Const Salt As String = "test-salt"
    Private Const SessionId As String = "session-1"
    ''' <summary>
    ''' The test run's base folder, used as the site's application path and as the place of
    ''' Web.config and License.xml.
    ''' </summary>
    Private Shared ReadOnly Site As String = AppDomain.CurrentDomain.BaseDirectory

    ' hosts the site in this folder, beside the copies of Web.config and License.xml
    Shared Sub New()
        AppDomain.CurrentDomain.SetData(".appPath", Site)
        AppDomain.CurrentDomain.SetData(".appVPath", "/")
        AppDomain.CurrentDomain.SetData(".:!MonoAspNetHostedApp!:.", "yes")
    End Sub

    Private Shared Function Sql(text As String, ParamArray values() As Object) As Object
        Using conn As New MySqlConnector.MySqlConnection(Configuration.ConfigurationManager.ConnectionStrings("Autoprov").ConnectionString)
            conn.Open()
            Dim cmd As New MySqlConnector.MySqlCommand(text, conn)
            For i As Integer = 0 To values.Length - 1
                cmd.Parameters.AddWithValue("@p" & i, values(i))
            Next
            Return cmd.ExecuteScalar()
        End Using
    End Function

    ''' <summary>
    ''' Without sch a random GUID is used; every scheme gets the salt as XMLImportKey, and the
    ''' licence XML path unless withLicenseXml is False.
    ''' </summary>
    Private Shared Function AddScheme(Optional sch As String = Nothing, Optional withLicenseXml As Boolean = True) As String
        sch = If(sch, Guid.NewGuid().ToString())
        Sql("INSERT INTO autoprov_schemes (GUID) VALUES (@p0)", sch)
        Sql("INSERT INTO autoprov_params VALUES (@p0, @p1, @p2)", sch, "\WebApp\XMLImportKey", Salt)
        If withLicenseXml Then Sql("INSERT INTO autoprov_params VALUES (@p0, @p1, @p2)", sch, "\CompilerValue\License\Wizard\LicenseXML", IO.Path.Combine(Site, "License.xml"))
        Return sch
    End Function

    ' a key for one phone, with the phones given as ID, status, ID, status...
    Private Shared Function AddKey(ParamArray phones() As Object) As String
        Dim key As String = Guid.NewGuid().ToString()
        Sql("INSERT INTO ninja_keys_license (LicenseKey, LicenseDate, CustomerNumber, Firstname, Lastname, Company) VALUES (@p0, '2026-01-02 03:04:05', 'C7', 'Ada', 'Lovelace', 'ACME')", key)
        For i As Integer = 0 To phones.Length - 1 Step 2
            Sql("INSERT INTO ninja_keys_license_codes VALUES (UUID(), @p0, @p1, @p2)", key, phones(i), phones(i + 1))
        Next
        Return key
    End Function

    Private Shared Function PhoneStatus(key As String, phone As String) As Object
        ' Nothing when the phone has no row, which RegistrationMovesFromPreviousPhoneId asserts
        ' for the old ID.
        Return Sql("SELECT PhoneStatus FROM ninja_keys_license_codes WHERE LicenseKey = @p0 AND PhoneId = @p1", key, phone)
    End Function

    ' the page's AES: IV from the session ID, key from the IV and the scheme's salt; zeros before it has them
    Private Shared Function Cipher(keyed As Boolean) As Security.Cryptography.Aes
        Dim aes As Security.Cryptography.Aes = Security.Cryptography.Aes.Create()
        ' The first 16 hex digits of the session ID's MD5 make a 16-byte IV, one AES block.
        Dim iv As String = Md5Hex(SessionId).Substring(0, 16)
        aes.IV = If(keyed, Text.Encoding.UTF8.GetBytes(iv), New Byte(15) {})
        ' The 32 hex digits of the MD5 of the IV plus the salt become a 32-byte key, so AES-256.
        aes.Key = If(keyed, Text.Encoding.UTF8.GetBytes(Md5Hex(iv & Salt)), New Byte(31) {})
        Return aes
    End Function

    Private Shared Function Md5Hex(value As String) As String
        Return BitConverter.ToString(Security.Cryptography.MD5.Create().ComputeHash(Text.Encoding.UTF8.GetBytes(value))).Replace("-", "").ToLower()
    End Function

    Private Shared Function Query(sch As String, data As String) As String
        Dim bytes() As Byte = Text.Encoding.UTF8.GetBytes(data)
        ' The encrypted data is Base64 and then URL-encoded, because Base64 may hold +, / and =,
        ' which a query string would alter.
        Return "sch=" & sch & "&sessionid=" & SessionId & "&str=" & Web.HttpUtility.UrlEncode(Convert.ToBase64String(Cipher(True).CreateEncryptor().TransformFinalBlock(bytes, 0, bytes.Length)))
    End Function

    ' one request to the page; the answer decrypted unless clear
    Private Function Ask(query As String, Optional keyed As Boolean = True, Optional clear As Boolean = False) As Xml.XmlDocument
        Dim config As New Xml.XmlDocument
        config.Load(IO.Path.Combine(Site, "Web.config"))
        ' The handler type is read from Web.config, so the test runs whatever type is registered
        ' there; an unknown type name throws.
        Dim handler As Web.IHttpHandler = Activator.CreateInstance(Type.GetType(config.SelectSingleNode("//httpHandlers/add[@path='global.quickvalidation.aspx']/@type").Value, True))

        Dim writer As New IO.StringWriter
        Web.HttpContext.Current = New Web.HttpContext(New Web.Hosting.SimpleWorkerRequest("global.quickvalidation.aspx", query, writer))
        handler.ProcessRequest(Web.HttpContext.Current)
        ' Flushing moves buffered output into writer before it is read.
        Web.HttpContext.Current.Response.Flush()

        Dim answer As String = writer.ToString()
        If Not clear Then
            ' Unless clear is set, the answer must be Base64 of the encrypted XML; clear is for
            ' requests that ask for plain XML.
            Dim data() As Byte = Convert.FromBase64String(answer)
            answer = Text.Encoding.UTF8.GetString(Cipher(keyed).CreateDecryptor().TransformFinalBlock(data, 0, data.Length))
        End If
        Dim doc As New Xml.XmlDocument
        doc.LoadXml(answer)
        Return doc
    End Function

    Private Function Licence(sch As String, key As String, phone As String, Optional more As String = "") As Xml.XmlDocument
        ' Fields are joined by ";" with tagstr equal to the scheme; more is appended as it is, for
        ' example ";prevlicid=phone-old".
        Return Ask(Query(sch, "aid=" & key & ";licid=" & phone & ";tagstr=" & sch & more))
    End Function

    Private Shared Function Node(doc As Xml.XmlDocument, name As String) As String
        ' First match anywhere in the document, also for attribute paths such as Exception/@code;
        ' a missing node throws.
        Return doc.SelectSingleNode("//" & name).InnerText
    End Function

    ' the jobs

    <Fact>
    Public Sub KnownKeyAnswersLicenceAndRegistersPhone()
        Dim key As String = AddKey()
        Dim doc As Xml.XmlDocument = Licence(AddScheme(), key, "phone-1")
        ' Texts of the elements two levels under Store, in document order, joined by "|".
        Dim fields As String = String.Join("|", From node As Xml.XmlNode In doc.SelectNodes("/Store/*/*") Select node.InnerText)

        Assert.Equal(key & "|2026-01-02T03:04:05|1899-12-30T00:00:00|C7|Ada|Lovelace|ACME|False", fields)
        Assert.Equal("valid", Web.HttpContext.Current.Response.Headers("melvarex_provisioning"))
        Assert.Equal(0, PhoneStatus(key, "phone-1"))
    End Sub

    <Fact>
    Public Sub AnswersClearXmlOnRequestFromBase64OfTheData()
        Dim sch As String = AddScheme()
        ' Here the fields are Base64 before encryption, and responseclearxml=1 asks for an
        ' unencrypted answer.
        Dim data As String = Convert.ToBase64String(Text.Encoding.UTF8.GetBytes("aid=" & AddKey() & ";licid=phone-1;tagstr=" & sch & ";responseclearxml=1"))
        Assert.Equal("False", Node(Ask(Query(sch, data), clear:=True), "IsDemoVersion"))
    End Sub

    <Theory>
    <InlineData("ValidUntil", "2000-01-01")>
    <InlineData("Deleted", "1")>
    <InlineData("IsActive", "0")>
    Public Sub RefusedKeyAnswersDemoVersion(column As String, setting As String)
        Dim key As String = AddKey()
        ' The column name comes from InlineData, and the setting is passed as text for MySQL to
        ' convert.
        Sql("UPDATE ninja_keys_license SET " & column & " = @p1 WHERE LicenseKey = @p0", key, setting)
        Assert.Equal("True", Node(Licence(AddScheme(), key, "phone-1"), "IsDemoVersion"))
    End Sub

    <Fact>
    Public Sub MissingSessionIdAnswersException1075()
        ' Without sessionid, the answer is decrypted with the unkeyed cipher.
        Assert.Equal("1075", Node(Ask("sch=any&str=x", keyed:=False), "Exception/@code"))
    End Sub

    ' the rules they rest on

    <Fact>
    Public Sub SeatsTakenRefuseAndFreedSeatBringsPhoneBackOnline()
        Dim sch As String = AddScheme()
        Dim key As String = AddKey("phone-a", 0, "phone-b", 1)
        ' With phone-a online, phone-b is refused; once phone-a is set to 1, the same request
        ' gives phone-b the licence and sets it online.
        Assert.Equal("True", Node(Licence(sch, key, "phone-b"), "IsDemoVersion"))

        Sql("UPDATE ninja_keys_license_codes SET PhoneStatus = 1 WHERE LicenseKey = @p0 AND PhoneId = 'phone-a'", key)
        Assert.Equal("False", Node(Licence(sch, key, "phone-b"), "IsDemoVersion"))
        Assert.Equal(0, PhoneStatus(key, "phone-b"))
    End Sub

    <Fact>
    Public Sub RegistrationMovesFromPreviousPhoneId()
        Dim key As String = AddKey("phone-old", 0)
        ' prevlicid moves phone-old's row to phone-new instead of adding one.
        Assert.Equal("False", Node(Licence(AddScheme(), key, "phone-new", ";prevlicid=phone-old"), "IsDemoVersion"))
        Assert.Equal(0, PhoneStatus(key, "phone-new"))
        Assert.Null(PhoneStatus(key, "phone-old"))
    End Sub

    <Fact>
    Public Sub SchemeAddedAfterFirstRequestIsFound()
        Dim sch As String = Guid.NewGuid().ToString()
        Dim request As String = Query(sch, "aid=" & AddKey() & ";licid=phone-1;tagstr=" & sch)
        ' Before the scheme exists, the error comes back under the unkeyed cipher; the same
        ' request must succeed once AddScheme has run.
        Assert.Equal("1091", Node(Ask(request, keyed:=False), "Exception/@code"))

        AddScheme(sch)
        Assert.Equal("False", Node(Ask(request), "IsDemoVersion"))
    End Sub

    <Fact>
    Public Sub ErrorsAnswerTheirCodes()
        Dim sch As String = AddScheme()
        ' An undecryptable str gives 1001, a trailing tagstr=other gives 3581, and a scheme
        ' without licence XML gives 5121.
        Assert.Equal("1001", Node(Ask("sch=" & sch & "&sessionid=" & SessionId & "&str=not-encrypted"), "Exception/@code"))
        Assert.Equal("3581", Node(Licence(sch, AddKey(), "phone-1", ";tagstr=other"), "Exception/@code"))
        Assert.Equal("5121", Node(Licence(AddScheme(withLicenseXml:=False), AddKey(), "phone-1"), "Exception/@code"))
    End Sub

End Class
