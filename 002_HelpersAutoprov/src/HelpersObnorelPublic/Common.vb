Imports System.Globalization
Imports System.Text
Imports System.Text.RegularExpressions

Namespace HelpersObnorelPublic
    ''' <summary>
    ''' General helpers of the maker's library: identifiers, list/string conversion, null handling,
    ''' database date literals, random strings, Base64, CPU identification and input checks.
    ''' </summary>
    Public Class Common

        Public Enum Base64Coding
            UTF8
        End Enum

        ''' <summary>
        ''' A random identifier of lower-case hex digits with the given length (32 gives the form
        ''' of a GUID without dashes). Longer lengths are built from several GUIDs.
        ''' </summary>
        Public Shared Function NewGUID(ByVal length As Integer) As String
            Dim sb As New StringBuilder
            While sb.Length < length
                sb.Append(Guid.NewGuid().ToString("N"))
            End While
            Return sb.ToString(0, Math.Max(length, 0))
        End Function

        ''' <summary>
        ''' Joins the items (ArrayList, List, array ...) with the delimiter; each item is wrapped in
        ''' prefix and suffix, e.g. ({"a","b"}, ",", "'", "'") gives 'a','b'. Nothing gives "".
        ''' </summary>
        Public Shared Function ArrayToString(ByVal items As IEnumerable, ByVal delimiter As String, Optional ByVal prefix As String = "", Optional ByVal suffix As String = "") As String
            If items Is Nothing Then Return ""
            If TypeOf items Is String Then Return prefix & CStr(items) & suffix
            Dim sb As New StringBuilder
            Dim first As Boolean = True
            For Each item As Object In items
                If Not first Then sb.Append(delimiter)
                sb.Append(prefix).Append(Convert.ToString(item, CultureInfo.InvariantCulture)).Append(suffix)
                first = False
            Next
            Return sb.ToString
        End Function

        ''' <summary>
        ''' Splits text at the delimiter (a string, not single characters) and converts each part to
        ''' itemType. Empty parts are kept. Nothing or "" gives an empty list.
        ''' </summary>
        Public Shared Function StringToArrayList(ByVal text As String, ByVal delimiter As String, ByVal itemType As Type) As ArrayList
            Dim res As New ArrayList
            If String.IsNullOrEmpty(text) Then Return res
            Dim parts As String() = If(String.IsNullOrEmpty(delimiter), New String() {text}, text.Split(New String() {delimiter}, StringSplitOptions.None))
            For Each part As String In parts
                res.Add(NotNullValue(part, If(itemType, GetType(String))))
            Next
            Return res
        End Function

        ''' <summary>Case-insensitive comparison; Nothing equals "".</summary>
        Public Shared Function StringsEqual(ByVal a As String, ByVal b As String) As Boolean
            Return String.Equals(If(a, ""), If(b, ""), StringComparison.OrdinalIgnoreCase)
        End Function

        ''' <summary>
        ''' Nothing and DBNull become the empty value of valueType ("" for String, 0, False,
        ''' Date.MinValue ...); other values are converted to valueType when possible and returned
        ''' unchanged otherwise.
        ''' </summary>
        Public Shared Function NotNullValue(ByVal value As Object, ByVal valueType As Type) As Object
            If valueType Is Nothing Then Return value
            Dim t As Type = If(Nullable.GetUnderlyingType(valueType), valueType)
            If value Is Nothing OrElse TypeOf value Is DBNull Then
                If t Is GetType(String) Then Return ""
                If t.IsValueType Then Return Activator.CreateInstance(t)
                Return Nothing
            End If
            If t.IsInstanceOfType(value) Then Return value
            Try
                If t Is GetType(String) Then Return Convert.ToString(value, CultureInfo.InvariantCulture)
                If t.IsEnum Then
                    If TypeOf value Is String Then Return [Enum].Parse(t, CStr(value), True)
                    Return [Enum].ToObject(t, Convert.ToInt64(value, CultureInfo.InvariantCulture))
                End If
                If t Is GetType(Boolean) AndAlso TypeOf value Is String Then
                    Dim s As String = CStr(value).Trim
                    If s = "" Then Return False
                    If s = "1" OrElse StringsEqual(s, "true") Then Return True
                    If s = "0" OrElse StringsEqual(s, "false") Then Return False
                End If
                If TypeOf value Is String AndAlso CStr(value).Trim = "" Then
                    Return Activator.CreateInstance(t)
                End If
                Return Convert.ChangeType(value, t, CultureInfo.InvariantCulture)
            Catch
                Return value
            End Try
        End Function

        ''' <summary>MySQL literal text (without quotes): yyyy-MM-dd HH:mm:ss, or yyyy-MM-dd.</summary>
        Public Shared Function MySqlDate(ByVal value As Date, ByVal withTime As Boolean) As String
            Return value.ToString(If(withTime, "yyyy-MM-dd HH:mm:ss", "yyyy-MM-dd"), CultureInfo.InvariantCulture)
        End Function

        ''' <summary>
        ''' Access/OleDb literal text (without the # delimiters): MM/dd/yyyy HH:mm:ss, or MM/dd/yyyy.
        ''' </summary>
        Public Shared Function OleDbDate(ByVal value As Date, ByVal withTime As Boolean) As String
            Return value.ToString(If(withTime, "MM/dd/yyyy HH:mm:ss", "MM/dd/yyyy"), CultureInfo.InvariantCulture)
        End Function

        ''' <summary>
        ''' SQLite date as a Julian day number (the REAL form of SQLite's julianday()), written
        ''' with invariant digits so that it can be used unquoted and compared with &lt; and &gt;.
        ''' </summary>
        Public Shared Function SQLiteDate(ByVal value As Date) As String
            Dim julianDay As Double = (value - New Date(1899, 12, 30)).TotalDays + 2415018.5
            Return julianDay.ToString("0.00000000", CultureInfo.InvariantCulture)
        End Function

        ''' <summary>A random string of letters (A-Z, a-z) and digits from a cryptographic source.</summary>
        Public Shared Function GetRandomString(ByVal length As Integer, Optional ByVal type As Enums.RandomType = Enums.RandomType.AlphaNumeric) As String
            Const chars As String = "ABCDEFGHIJKLMNOPQRSTUVWXYZabcdefghijklmnopqrstuvwxyz0123456789"
            If length <= 0 Then Return ""
            Dim buffer(length - 1) As Byte
            Using rng As New System.Security.Cryptography.RNGCryptoServiceProvider
                rng.GetBytes(buffer)
            End Using
            Dim sb As New StringBuilder(length)
            For Each b As Byte In buffer
                sb.Append(chars(b Mod chars.Length))
            Next
            Return sb.ToString
        End Function

        Public Shared Function Base64Encode(ByVal text As String, ByVal coding As Base64Coding) As String
            Return Convert.ToBase64String(GetEncoding(coding).GetBytes(If(text, "")))
        End Function

        ''' <summary>Nothing or "" gives ""; text that is not Base64 throws a FormatException.</summary>
        Public Shared Function Base64Decode(ByVal text As String, ByVal coding As Base64Coding) As String
            If String.IsNullOrEmpty(text) Then Return ""
            Return GetEncoding(coding).GetString(Convert.FromBase64String(text))
        End Function

        Private Shared Function GetEncoding(ByVal coding As Base64Coding) As Encoding
            Return New UTF8Encoding(False)
        End Function

        ''' <summary>
        ''' One 16-character upper-case hex identifier per physical processor (the length of a
        ''' Windows ProcessorId). It is derived from the processor description (vendor, family,
        ''' model, stepping, name) found in /proc/cpuinfo on Linux or in the registry on Windows, so
        ''' it stays the same across restarts of the same machine. An empty list when nothing can be
        ''' read.
        ''' </summary>
        Public Shared Function GetCPUID() As List(Of String)
            Dim descriptions As New List(Of String)
            Try
                If IO.File.Exists("/proc/cpuinfo") Then
                    Dim current As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
                    Dim lines As New List(Of String)(IO.File.ReadAllLines("/proc/cpuinfo"))
                    lines.Add("")
                    For Each line As String In lines
                        If line.Trim = "" Then
                            If current.Count > 0 Then
                                Dim d As String = String.Join("|", {"vendor_id", "cpu family", "model", "stepping", "model name", "physical id"}.Select(Function(k) If(current.ContainsKey(k), current(k), "")))
                                If Not descriptions.Contains(d) Then descriptions.Add(d)
                                current.Clear()
                            End If
                        ElseIf line.Contains(":") Then
                            current(line.Substring(0, line.IndexOf(":")).Trim) = line.Substring(line.IndexOf(":") + 1).Trim
                        End If
                    Next
                ElseIf Environment.OSVersion.Platform = PlatformID.Win32NT Then
                    Using key = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("HARDWARE\DESCRIPTION\System\CentralProcessor\0")
                        If key IsNot Nothing Then descriptions.Add(String.Format("{0}|{1}|{2}", key.GetValue("VendorIdentifier"), key.GetValue("Identifier"), key.GetValue("ProcessorNameString")))
                    End Using
                End If
            Catch
            End Try
            Dim ids As New List(Of String)
            For Each d As String In descriptions
                Dim id As String = Crypt.MD5.MD5Hash(d, Crypt.MD5.MD5Format.MD5Half).Substring(0, 16)
                If Not ids.Contains(id) Then ids.Add(id)
            Next
            Return ids
        End Function

        ''' <summary>
        ''' MD5: the text is a clear (not encrypted) ID made of hex digits, optionally in groups
        ''' joined by "-" (e.g. an MD5 hash, or a LICID like "&lt;hex&gt;-0000"), with at least 32
        ''' hex digits. Base64 or other encrypted text fails. Nothing fails.
        ''' </summary>
        Public Shared Function CheckInput(ByVal text As String, ByVal type As Enums.CheckInputType) As Boolean
            If String.IsNullOrEmpty(text) Then Return False
            Select Case type
                Case Enums.CheckInputType.MD5
                    Return Regex.IsMatch(text, "^[0-9A-Fa-f]+(-[0-9A-Fa-f]+)*$") AndAlso text.Replace("-", "").Length >= 32
            End Select
            Return False
        End Function

        ''' <summary>
        ''' Version of the assembly that creates the object (the web application when a page does).
        ''' AssemblyDate comes from an auto-generated version (Build = days since 1.1.2000,
        ''' Revision = seconds/2 since midnight); otherwise it is the file time of the assembly.
        ''' </summary>
        Public Class AssemblyVersion
            Public Property Major As Integer
            Public Property Minor As Integer
            Public Property Build As Integer
            Public Property Revision As Integer
            Public Property AssemblyDate As Date

            <System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)>
            Public Sub New()
                Dim asm As System.Reflection.Assembly = System.Reflection.Assembly.GetCallingAssembly()
                Dim v As Version = asm.GetName().Version
                Major = v.Major : Minor = v.Minor : Build = v.Build : Revision = v.Revision
                If v.Build > 0 AndAlso v.Revision > 0 Then
                    AssemblyDate = New Date(2000, 1, 1).AddDays(v.Build).AddSeconds(v.Revision * 2)
                Else
                    Try
                        AssemblyDate = IO.File.GetLastWriteTime(asm.Location)
                    Catch
                        AssemblyDate = Date.MinValue
                    End Try
                End If
            End Sub
        End Class

    End Class
End Namespace
