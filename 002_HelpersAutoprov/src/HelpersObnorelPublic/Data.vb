Imports System.Globalization
Imports System.IO
Imports System.Reflection
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Security.Cryptography
Imports System.Text
Imports System.Xml
Imports System.Xml.Serialization

Namespace HelpersObnorelPublic
    ''' <summary>
    ''' Conversions between objects, DataSets/DataTables/DataRows, XML and query strings, and the
    ''' (optionally encrypted) binary form exchanged between servers and clients.
    ''' Encrypted blocks: AES-256-CBC (PKCS7) with a key derived from the key string by SHA-256, a
    ''' random IV in front, and an HMAC-SHA256 over IV and cipher text at the end (key derived from
    ''' the same string). A wrong key or altered data fails the HMAC check with a
    ''' CryptographicException, so it never deserializes.
    ''' </summary>
    Public Class Data

#Region "Binary serialization"

        ''' <summary>BinaryFormatter bytes of obj (its types need &lt;Serializable&gt;), AES encrypted with key when encrypt is True.</summary>
        Public Shared Function SerializeObject(Of T)(ByVal obj As T, ByVal encrypt As Boolean, ByVal key As String) As Byte()
            Dim bytes As Byte()
            Using ms As New MemoryStream
                Dim bf As New BinaryFormatter
                bf.Serialize(ms, obj)
                bytes = ms.ToArray
            End Using
            Return If(encrypt, EncryptBytes(bytes, key), bytes)
        End Function

        ''' <summary>
        ''' As SerializeObject(obj, True, key) (always encrypted), but a failure returns
        ''' Nothing with its message in err instead of throwing; err is "" on success.
        ''' </summary>
        Public Shared Function SerializeObject(ByRef err As String, ByVal obj As Object, ByVal key As String) As Byte()
            Try
                err = ""
                Return SerializeObject(Of Object)(obj, True, key)
            Catch ex As Exception
                err = ex.Message
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' Reverses SerializeObject. Throws a CryptographicException for a wrong key or altered
        ''' data and a SerializationException/InvalidCastException for data of another type.
        ''' Nothing or empty bytes give Nothing.
        ''' </summary>
        Public Shared Function DeserializeObject(Of T)(ByVal bytes As Byte(), ByVal encrypted As Boolean, ByVal key As String) As T
            If bytes Is Nothing OrElse bytes.Length = 0 Then Return Nothing
            If encrypted Then bytes = DecryptBytes(bytes, key)
            Using ms As New MemoryStream(bytes)
                Dim bf As New BinaryFormatter
                Return CType(bf.Deserialize(ms), T)
            End Using
        End Function

        ''' <summary>The DataSet as XML with its schema (UTF-8), AES encrypted with key when encrypt is True.</summary>
        Public Shared Function SerializeDataset(ByVal ds As DataSet, ByVal encrypt As Boolean, ByVal key As String) As Byte()
            Dim bytes As Byte()
            Using ms As New MemoryStream
                ds.WriteXml(ms, XmlWriteMode.WriteSchema)
                bytes = ms.ToArray
            End Using
            Return If(encrypt, EncryptBytes(bytes, key), bytes)
        End Function

        ''' <summary>Reverses SerializeDataset; throws as DeserializeObject does.</summary>
        Public Shared Function DeserializeDataset(ByVal bytes As Byte(), ByVal encrypted As Boolean, ByVal key As String) As DataSet
            If bytes Is Nothing OrElse bytes.Length = 0 Then Return Nothing
            If encrypted Then bytes = DecryptBytes(bytes, key)
            Dim ds As New DataSet
            Using ms As New MemoryStream(bytes)
                ds.ReadXml(ms, XmlReadMode.ReadSchema)
            End Using
            Return ds
        End Function

        Private Shared Sub DeriveKeys(ByVal key As String, ByRef aesKey As Byte(), ByRef macKey As Byte())
            Using sha As SHA256 = SHA256.Create()
                Dim k As Byte() = Encoding.UTF8.GetBytes(If(key, ""))
                aesKey = sha.ComputeHash(Encoding.UTF8.GetBytes("HelpersObnorelPublic.Data.AES|").Concat(k).ToArray)
                macKey = sha.ComputeHash(Encoding.UTF8.GetBytes("HelpersObnorelPublic.Data.MAC|").Concat(k).ToArray)
            End Using
        End Sub

        Private Shared Function EncryptBytes(ByVal plain As Byte(), ByVal key As String) As Byte()
            Dim aesKey As Byte() = Nothing, macKey As Byte() = Nothing
            DeriveKeys(key, aesKey, macKey)
            Using aesAlg As Aes = Aes.Create()
                aesAlg.KeySize = 256
                aesAlg.Mode = CipherMode.CBC
                aesAlg.Padding = PaddingMode.PKCS7
                aesAlg.Key = aesKey
                aesAlg.GenerateIV()
                Dim cipher As Byte()
                Using enc As ICryptoTransform = aesAlg.CreateEncryptor()
                    cipher = enc.TransformFinalBlock(plain, 0, plain.Length)
                End Using
                Dim body As Byte() = aesAlg.IV.Concat(cipher).ToArray
                Using hmac As New HMACSHA256(macKey)
                    Return body.Concat(hmac.ComputeHash(body)).ToArray
                End Using
            End Using
        End Function

        Private Shared Function DecryptBytes(ByVal data As Byte(), ByVal key As String) As Byte()
            Const ivLength As Integer = 16, macLength As Integer = 32
            If data.Length < ivLength + 16 + macLength Then Throw New CryptographicException("The data is too short to be an encrypted block.")
            Dim aesKey As Byte() = Nothing, macKey As Byte() = Nothing
            DeriveKeys(key, aesKey, macKey)
            Dim bodyLength As Integer = data.Length - macLength
            Dim expected As Byte()
            Using hmac As New HMACSHA256(macKey)
                expected = hmac.ComputeHash(data, 0, bodyLength)
            End Using
            Dim diff As Integer = 0
            For i As Integer = 0 To macLength - 1
                diff = diff Or (expected(i) Xor data(bodyLength + i))
            Next
            If diff <> 0 Then Throw New CryptographicException("Wrong key or altered data: the block cannot be decrypted.")
            Using aesAlg As Aes = Aes.Create()
                aesAlg.KeySize = 256
                aesAlg.Mode = CipherMode.CBC
                aesAlg.Padding = PaddingMode.PKCS7
                aesAlg.Key = aesKey
                aesAlg.IV = data.Take(ivLength).ToArray
                Using dec As ICryptoTransform = aesAlg.CreateDecryptor()
                    Return dec.TransformFinalBlock(data, ivLength, bodyLength - ivLength)
                End Using
            End Using
        End Function

#End Region

#Region "XML serialization"

        Private Shared ReadOnly Serializers As New Dictionary(Of String, XmlSerializer)

        ''' <summary>One XmlSerializer per type and root name (serializers with a root override are not cached by .NET).</summary>
        Private Shared Function GetSerializer(ByVal type As Type, ByVal rootName As String) As XmlSerializer
            Dim cacheKey As String = type.AssemblyQualifiedName & "|" & rootName
            SyncLock Serializers
                Dim ser As XmlSerializer = Nothing
                If Not Serializers.TryGetValue(cacheKey, ser) Then
                    ser = If(String.IsNullOrEmpty(rootName), New XmlSerializer(type), New XmlSerializer(type, New XmlRootAttribute(rootName)))
                    Serializers(cacheKey) = ser
                End If
                Return ser
            End SyncLock
        End Function

        ''' <summary>
        ''' Reads XML text whose root element is rootName ("" = the type's default root) into a T.
        ''' On failure returns Nothing and sets ex (ex is Nothing on success).
        ''' </summary>
        Public Shared Function XMLtoGeneric(Of T)(ByVal xml As String, ByVal rootName As String, ByRef ex As Exception) As T
            Try
                ex = Nothing
                Using sr As New StringReader(If(xml, ""))
                    Return CType(GetSerializer(GetType(T), rootName).Deserialize(sr), T)
                End Using
            Catch e As Exception
                ex = e
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' The object as an XmlDocument (UTF-8 declaration, no xsi/xsd namespace attributes) whose
        ''' root element is rootName ("" = the type's default root).
        ''' </summary>
        Public Shared Function GenericToXML(Of T)(ByVal obj As T, ByVal rootName As String) As XmlDocument
            Dim type As Type = If(obj Is Nothing, GetType(T), obj.GetType)
            Dim ns As New XmlSerializerNamespaces
            ns.Add("", "")
            Dim doc As New XmlDocument
            Using ms As New MemoryStream
                Using w As XmlWriter = XmlWriter.Create(ms, New XmlWriterSettings With {.Encoding = New UTF8Encoding(False)})
                    GetSerializer(type, rootName).Serialize(w, obj, ns)
                End Using
                ms.Position = 0
                doc.Load(ms)
            End Using
            Return doc
        End Function

#End Region

#Region "Rows and query strings to objects"

        ''' <summary>One T per row (see DataRowToGeneric). Nothing gives an empty list.</summary>
        Public Shared Function DataTableToList(Of T)(ByVal dt As DataTable) As List(Of T)
            Dim res As New List(Of T)
            If dt Is Nothing Then Return res
            For Each dr As DataRow In dt.Rows
                res.Add(DataRowToGeneric(Of T)(dr))
            Next
            Return res
        End Function

        ''' <summary>
        ''' A new T whose writable public properties and fields take the values of the columns of
        ''' the same name (case-insensitive), converted to their types (numbers, Boolean from 0/1,
        ''' enums from numbers or names, dates). DBNull and columns without a member are skipped,
        ''' so those members keep their defaults. Nothing gives a new T with all defaults.
        ''' </summary>
        Public Shared Function DataRowToGeneric(Of T)(ByVal dr As DataRow) As T
            Dim obj As T = CreateInstance(Of T)()
            If dr Is Nothing Then Return obj
            Dim target As Object = obj
            For Each col As DataColumn In dr.Table.Columns
                SetMember(target, col.ColumnName, dr(col))
            Next
            Return CType(target, T)
        End Function

        ''' <summary>
        ''' Parses "name=value" pairs separated by delimiter into a new T (members matched by name,
        ''' case-insensitive; unknown names ignored; a leading "?" is dropped). With "&amp;" the text
        ''' is a URL query string and its values are URL-decoded; other delimiters take values as
        ''' they are. A value may contain "=".
        ''' </summary>
        Public Shared Function QueryStringToObject(Of T)(ByVal queryString As String, ByVal delimiter As String) As T
            Dim obj As T = CreateInstance(Of T)()
            Dim target As Object = obj
            Dim qs As String = If(queryString, "")
            If qs.StartsWith("?") Then qs = qs.Substring(1)
            If qs = "" OrElse String.IsNullOrEmpty(delimiter) Then Return obj
            Dim urlEncoded As Boolean = (delimiter = "&")
            For Each pair As String In qs.Split(New String() {delimiter}, StringSplitOptions.RemoveEmptyEntries)
                Dim pos As Integer = pair.IndexOf("=")
                Dim name As String = If(pos < 0, pair, pair.Substring(0, pos)).Trim
                Dim value As String = If(pos < 0, "", pair.Substring(pos + 1))
                If urlEncoded Then
                    name = System.Web.HttpUtility.UrlDecode(name)
                    value = System.Web.HttpUtility.UrlDecode(value)
                End If
                If name > "" Then SetMember(target, name, value)
            Next
            Return CType(target, T)
        End Function

        Private Shared Function CreateInstance(Of T)() As T
            If GetType(T) Is GetType(String) Then Return CType(CObj(""), T)
            Return CType(Activator.CreateInstance(GetType(T), True), T)
        End Function

        ''' <summary>Sets the writable property or field of that name (case-insensitive); values that do not convert are skipped.</summary>
        Private Shared Sub SetMember(ByVal target As Object, ByVal name As String, ByVal value As Object)
            If target Is Nothing OrElse value Is Nothing OrElse TypeOf value Is DBNull Then Return
            Const flags As BindingFlags = BindingFlags.Public Or BindingFlags.Instance Or BindingFlags.IgnoreCase
            Dim type As Type = target.GetType
            Try
                Dim prop As PropertyInfo = type.GetProperty(name, flags)
                If prop IsNot Nothing AndAlso prop.CanWrite AndAlso prop.GetIndexParameters.Length = 0 Then
                    Dim v As Object = ConvertValue(value, prop.PropertyType)
                    If v IsNot Nothing OrElse Not prop.PropertyType.IsValueType Then prop.SetValue(target, v, Nothing)
                    Return
                End If
                Dim fld As FieldInfo = type.GetField(name, flags)
                If fld IsNot Nothing AndAlso Not fld.IsInitOnly Then
                    Dim v As Object = ConvertValue(value, fld.FieldType)
                    If v IsNot Nothing OrElse Not fld.FieldType.IsValueType Then fld.SetValue(target, v)
                End If
            Catch
                ' A value that does not fit its member leaves the member at its default.
            End Try
        End Sub

        Private Shared Function ConvertValue(ByVal value As Object, ByVal targetType As Type) As Object
            Dim t As Type = If(Nullable.GetUnderlyingType(targetType), targetType)
            If t.IsInstanceOfType(value) Then Return value
            If t Is GetType(Date) AndAlso TypeOf value Is String Then
                Dim d As Date
                If Date.TryParse(CStr(value), CultureInfo.InvariantCulture, DateTimeStyles.None, d) OrElse Date.TryParse(CStr(value), d) Then Return d
                Return Nothing
            End If
            Dim res As Object = Common.NotNullValue(value, t)
            If res Is Nothing OrElse t.IsInstanceOfType(res) Then Return res
            Return Nothing
        End Function

#End Region

    End Class
End Namespace
