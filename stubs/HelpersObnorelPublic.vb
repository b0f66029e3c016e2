' Stand-in for the maker's helper library HelpersObnorelPublic, which no registry serves:
' only the members that this program calls, each doing its work for real.

Namespace HelpersObnorelPublic

    Public Class Common
        Public Enum Base64Coding
            UTF8
        End Enum

        Public Shared Function QueryStringToObject(Of T As New)(value As String, separator As String) As T
            Dim result As New T
            For Each part As String In value.Split(New String() {separator}, StringSplitOptions.None)
                Dim pair() As String = part.Split(New Char() {"="c}, 2)
                Dim prop As Reflection.PropertyInfo = GetType(T).GetProperty(pair(0).Trim(), Reflection.BindingFlags.Public Or Reflection.BindingFlags.Instance Or Reflection.BindingFlags.IgnoreCase)
                If prop IsNot Nothing AndAlso pair.Length = 2 Then prop.SetValue(result, pair(1), Nothing)
            Next
            Return result
        End Function

        Public Shared Function Base64Decode(value As String, coding As Base64Coding) As String
            Return Text.Encoding.UTF8.GetString(Convert.FromBase64String(value))
        End Function

        Public Shared Function StringsEqual(a As String, b As String) As Boolean
            Return String.Equals(a & "", b & "", StringComparison.OrdinalIgnoreCase)
        End Function
    End Class

    Public Class SQL2
        Private Shared Function Command(sql As String, parameters() As Object) As MySqlConnector.MySqlCommand
            Dim conn As New MySqlConnector.MySqlConnection(Configuration.ConfigurationManager.ConnectionStrings("Autoprov").ConnectionString)
            conn.Open()
            Dim cmd As New MySqlConnector.MySqlCommand(sql, conn)
            For i As Integer = 0 To parameters.Length - 2 Step 2
                cmd.Parameters.AddWithValue(parameters(i), parameters(i + 1))
            Next
            Return cmd
        End Function

        Public Shared Function DbIsAccessible() As Boolean
            Try
                Command("SELECT 1", New Object() {}).Connection.Dispose()
                Return True
            Catch
                Return False
            End Try
        End Function

        ' parameters: name, value, name, value, ...
        Public Shared Function GetDataTable(sql As String, ParamArray parameters() As Object) As DataTable
            Dim cmd As MySqlConnector.MySqlCommand = Command(sql, parameters)
            Using cmd.Connection
                Dim table As New DataTable
                table.Load(cmd.ExecuteReader())
                Return table
            End Using
        End Function

        Public Shared Function ExecuteNonQuery(sql As String, ParamArray parameters() As Object) As Integer
            Dim cmd As MySqlConnector.MySqlCommand = Command(sql, parameters)
            Using cmd.Connection
                Return cmd.ExecuteNonQuery()
            End Using
        End Function
    End Class

    Public Class InOut
        Public Shared Function FileIsAccessible(path As String) As Boolean
            Try
                IO.File.OpenRead(path).Dispose()
                Return True
            Catch
                Return False
            End Try
        End Function
    End Class

    Public Class HTTP
        Public Shared Sub ResponseString(value As String)
            Web.HttpContext.Current.Response.Write(value)
        End Sub
    End Class

    Namespace Crypt

        Public Class AES
            Private ReadOnly cipher As Security.Cryptography.Aes = Security.Cryptography.Aes.Create()
            Private ReadOnly encoding As Text.Encoding

            Public Sub New(key As String, iv As String, keySize As Integer, mode As Security.Cryptography.CipherMode, encoding As Text.Encoding)
                Me.encoding = encoding
                cipher.KeySize = keySize
                cipher.Mode = mode
                cipher.Padding = Security.Cryptography.PaddingMode.PKCS7
                cipher.Key = Fit(key, keySize \ 8)
                cipher.IV = Fit(iv, 16)
            End Sub

            ' the encoding's bytes of value, padded with zeros or cut to length
            Private Function Fit(value As String, length As Integer) As Byte()
                Dim bytes() As Byte = encoding.GetBytes(value & "")
                ReDim Preserve bytes(length - 1)
                Return bytes
            End Function

            Public Function EncryptData(value As String) As String
                Dim data() As Byte = encoding.GetBytes(value)
                Return Convert.ToBase64String(cipher.CreateEncryptor().TransformFinalBlock(data, 0, data.Length))
            End Function

            Public Function DecryptData(base64 As String) As String
                Dim data() As Byte = Convert.FromBase64String(base64)
                Return encoding.GetString(cipher.CreateDecryptor().TransformFinalBlock(data, 0, data.Length))
            End Function
        End Class

        Public Class MD5
            Public Enum MD5Format
                Hex
            End Enum

            Public Shared Function MD5Hash(value As String, format As MD5Format) As String
                Dim hash() As Byte = Security.Cryptography.MD5.Create().ComputeHash(Text.Encoding.UTF8.GetBytes(value))
                Return BitConverter.ToString(hash).Replace("-", "").ToLowerInvariant()
            End Function
        End Class

    End Namespace

    Namespace Data
        Public Class Converts
            Public Shared Function IndentXML(doc As System.Xml.XmlDocument) As String
                Using stream As New IO.MemoryStream
                    Using writer As System.Xml.XmlWriter = System.Xml.XmlWriter.Create(stream, New System.Xml.XmlWriterSettings With {.Indent = True, .Encoding = New Text.UTF8Encoding(False)})
                        doc.Save(writer)
                    End Using
                    Return Text.Encoding.UTF8.GetString(stream.ToArray())
                End Using
            End Function
        End Class
    End Namespace

    Namespace XML
        Public Class XmlBuilder
            Public Class XmlNodeAttribute
                Public Name As String
                Public Value As String

                Public Sub New(name As String, value As String)
                    Me.Name = name
                    Me.Value = value
                End Sub
            End Class

            ' ChildNodes(0) is the declaration, ChildNodes(1) the root
            Public Shared Function XmlInitXmlDoc(rootName As String) As System.Xml.XmlDocument
                Dim doc As New System.Xml.XmlDocument
                doc.AppendChild(doc.CreateXmlDeclaration("1.0", "utf-8", Nothing))
                doc.AppendChild(doc.CreateElement(rootName))
                Return doc
            End Function

            Public Shared Function XmlAppendNode(doc As System.Xml.XmlDocument, parent As System.Xml.XmlNode, name As String, value As String) As System.Xml.XmlNode
                Return XmlAppendNode(doc, parent, name, New List(Of XmlNodeAttribute), value)
            End Function

            Public Shared Function XmlAppendNode(doc As System.Xml.XmlDocument, parent As System.Xml.XmlNode, name As String, attributes As List(Of XmlNodeAttribute), value As String) As System.Xml.XmlNode
                Dim node As System.Xml.XmlElement = doc.CreateElement(name)
                For Each attr As XmlNodeAttribute In attributes
                    node.SetAttribute(attr.Name, attr.Value)
                Next
                If value <> "" Then node.InnerText = value
                Return parent.AppendChild(node)
            End Function

            Public Shared Sub XmlResponseToPage(doc As System.Xml.XmlDocument, endResponse As Boolean)
                Dim resp As Web.HttpResponse = Web.HttpContext.Current.Response
                resp.ContentType = "text/xml"
                resp.Write(Data.Converts.IndentXML(doc))
                If endResponse Then resp.End()
            End Sub
        End Class
    End Namespace

End Namespace
