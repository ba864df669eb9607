Namespace AutoprovLibs.v1
''' <summary>
''' Each member's value is a bit index in the 32-bit modules word that GenerateLicenseCode encrypts
''' and ReadLicenseModules decodes. The encryption state lives in the shared _key, which every
''' public entry point sets through SetKey right before use.
''' </summary>
Public Class JugglerLicenser

#Region "PROPERTIES"

    Public Enum LicModes
        NotSet = 0
        Activate = 1
        Desactivate = 2
    End Enum

    Public Enum PhoneActivationStatus
        NotSet = -1
        Registered = 0
        Unregistered = 1
        TestLicense = 2
        Expired = 3
    End Enum

    ''' <summary>
    ''' Each value is a bit position in the modules word, from Basic at bit 0 to IsTrialLicense at
    ''' bit 31, so all 32 bits are named. Renumbering a member changes what existing codes mean.
    ''' </summary>
    Public Enum LicModules
        Basic = 0
        Juggler = 1
        Pro = 2
        CTI = 3
        Module_04 = 4
        Module_05 = 5
        Module_06 = 6
        Module_07 = 7
        Module_08 = 8
        Module_09 = 9
        Module_10 = 10
        TAPI = 11
        OutlookPlugin = 12
        P2PEncryption = 13
        DesktopSharing = 14
        Codec1080 = 15
        VideoCodec1001 = 16
        VideoCodec1002 = 17
        Module_18 = 18
        Module_19 = 19
        Module_20 = 20
        Module_21 = 21
        Module_22 = 22
        Module_23 = 23
        Module_24 = 24
        Module_25 = 25
        Module_26 = 26
        Module_27 = 27
        Module_28 = 28
        Module_29 = 29
        Module_30 = 30
        IsTrialLicense = 31
    End Enum

    ''' <summary>
    ''' The License value plus one forms the control word at generation, and is subtracted again
    ''' when reading. ParseLicense only accepts a checksum that is a declared member of this enum.
    ''' </summary>
    Public Enum CheckSum As UInt32
        License = 887653800
    End Enum

    ''' <summary>
    ''' SetKey overwrites these two words and EncryptData/DecryptData read them, so the key in
    ''' effect is whatever the most recent SetKey call stored.
    ''' </summary>
    Private Shared _key() As UInt32 = {&H112233, &H44556677}
    ''' <summary>
    ''' These are the indices in the final 20-character code that carry the four hex digits of the
    ''' shuffle seed; the other 16 positions carry the shuffled cipher digits. EncryptData and
    ''' ParseLicense both walk this array, so it must stay ascending, below 20 and four long, and
    ''' any change breaks existing codes.
    ''' </summary>
    Public Shared ShuffleKeyPositions() As Int32 = {3, 7, 11, 13}

#End Region

    ''' <summary>
    ''' An empty string falls back to a built-in default. Shorter strings are left-padded with zeros
    ''' to 9 characters and longer ones are cut to 16. The last 8 characters become _key(0) and the
    ''' remaining 1 to 8 become _key(1); e.g. "ABC" becomes "000000ABC", giving _key(0) = &amp;HABC
    ''' and _key(1) = 0. A non-hex character makes CUInt throw.
    ''' </summary>
    Public Shared Sub SetKey(ByVal keyString As String, ByVal checksum As CheckSum)

        If keyString = "" Then
            keyString = "0011223344556677"
        End If

        Do While keyString.Length < 9
            keyString = "0" & keyString
        Loop

        If keyString.Length > 16 Then
            keyString = keyString.Substring(0, 16)
        End If

        Dim keyhi As String = Microsoft.VisualBasic.Right(keyString, 8)
        Dim keylow As String = Microsoft.VisualBasic.Left(keyString, Len(keyString) - Len(keyhi))

        _key = New UInt32() {CUInt("&H" & keyhi), CUInt("&H" & keylow)}
    End Sub

    ''' <summary>
    ''' Both words are byte-swapped, rotated right by rotateBy, XORed in the key loop, byte-swapped
    ''' again, XORed with returnedVoid and rotated right by finalRotateBy. The 16 resulting hex
    ''' digits are shuffled with a random seed whose digits are interleaved at ShuffleKeyPositions.
    ''' Because the seed is random, identical inputs give a different code on each call, and every
    ''' one of them decodes to the same words.
    ''' </summary>
    Private Shared Function EncryptData(ByVal hcModules As UInt32, ByVal hcControlBits As UInt32) As String
        'Encrypts the modules status and the control bits
        Dim keySchedule As UInt32 = 0
        Dim keyRight As UInt32 = 0
        Dim keyLeft As UInt32 = 0
        Dim currentKey As UInt32 = 0
        Dim temp1 As UInt32 = 0
        Dim temp As UInt32 = 0
        Dim rotateBy As Byte = 0
        Dim finalRotateBy As UInt16 = 0
        Dim xorMask As UInt32 = 0
        Dim returnedVoid As UInt32 = 0
        Dim outData(1) As UInt32
        Dim decStr0 As String, decStr1 As String, hexval As String
        'Record the original order
        outData(0) = hcModules
        outData(1) = hcControlBits
        'unprotected key (keySchedule)
        keyLeft = _key(0)
        keyRight = _key(1)
        'setup key
        keySchedule = UInt32Addition(keyLeft, keyRight) Xor &HA5A5A5A5UI
        rotateBy = CByte(keySchedule And &H1FUI)
        currentKey = UInt32Addition(&H3A5C3A5CUI, rotateBy)
        temp1 = outData(0) And &HFF00FF00UI
        temp = outData(0) And &HFF00FFUI
        ' This swaps the two bytes inside each 16-bit half: &HAABBCCDD becomes &HBBAADDCC.
        temp1 = temp1 >> 8 Or temp << 8
        outData(0) = temp1 >> rotateBy Or temp1 << (32 - rotateBy)
        temp1 = outData(1) And &HFF00FF00UI
        temp = outData(1) And &HFF00FFUI
        temp1 = temp1 >> 8 Or temp << 8
        outData(1) = temp1 >> rotateBy Or temp1 << (32 - rotateBy)
        ' Eighteen rounds advance the key state. Only rounds 1 and then 0 apply their mask, to
        ' outData(1) and outData(0); round 11 fixes finalRotateBy and returnedVoid. DecryptData
        ' must run the identical sequence to reproduce these values.
        For i As Int32 = 17 To 0 Step -1
            ' Even the largest result, 36969 * 65535 + 65535, stays below 2^32, so the conversion
            ' to UInt32 cannot overflow; the same holds for 29969.
            keyLeft = CType(36969L * (keyLeft And &HFFFFUI) + (keyLeft >> 16), UInt32)
            keyRight = CType(29969L * (keyRight And &HFFFFUI) + (keyRight >> 16), UInt32)
            keySchedule = CType(30903L * keySchedule And &HFFFFFFFFL, UInt32)
            currentKey = currentKey Xor currentKey << 2
            currentKey = currentKey Xor currentKey >> 7
            currentKey = currentKey Xor currentKey << 25
            xorMask = CType((((CLng(keyLeft << 16) + keyRight) Xor keySchedule) + currentKey) And &HFFFFFFFFL, UInt32)
            If i < 2 Then outData(i) = outData(i) Xor xorMask
            If i = 11 Then
                finalRotateBy = CUShort(xorMask And &H1FUI)
                returnedVoid = UInt32Addition(currentKey, keySchedule)
            End If
        Next
        temp1 = outData(0) And &HFF00FF00UI
        temp = outData(0) And &HFF00FFUI
        outData(0) = (temp1 >> 8 Or temp << 8) Xor returnedVoid
        temp1 = outData(1) And &HFF00FF00UI
        temp = outData(1) And &HFF00FFUI
        outData(1) = (temp1 >> 8 Or temp << 8) Xor (returnedVoid Xor &HAB5A7B5AUI)
        outData(0) = outData(0) >> finalRotateBy Or outData(0) << (32 - finalRotateBy)
        outData(1) = outData(1) >> finalRotateBy Or outData(1) << (32 - finalRotateBy)
        ' Convert.ToString drops leading zeros. Word 0 is padded back to 8 digits so that it fills
        ' the right half, while word 1's missing zeros are restored by the left padding to 16
        ' characters.
        decStr0 = Convert.ToString(outData(0), 16)
        decStr1 = Convert.ToString(outData(1), 16)
        For i As Int32 = 1 To 8
            If Microsoft.VisualBasic.Len(decStr0) < i Then decStr0 = String.Format("0{0}", decStr0)
        Next
        hexval = String.Format("{0}{1}", decStr1, decStr0)
        Do While hexval.Length < 16 '16chars
            hexval = "0" & hexval
        Loop
        Dim rrg As New Random
        ' Next excludes its upper bound, so the seed lies in &H1111..&HFFFE and Hex always gives
        ' exactly four digits, one for each shuffle position.
        Dim randomArg As Int32 = rrg.Next(&H1111, &HFFFF)
        hexval = Shuffle(hexval, randomArg)
        'ADD randomarg in right order
        Dim retStr As New System.Text.StringBuilder : Dim countCurrentAdded As Int32 = 0 : Dim countArgAdded As Int32 = 0
        ' Len of an Int32 is its storage size, 4, so the loop emits 16 + 4 = 20 characters. Listed
        ' positions take the next seed digit; all others take the next cipher digit.
        For i As Int32 = 0 To Len(hexval) + Len(randomArg) - 1
            If Array.IndexOf(ShuffleKeyPositions, i) < 0 Then
                retStr.Append(hexval.Substring(countCurrentAdded, 1)) : countCurrentAdded += 1
            Else
                Dim hexRandom As String = Microsoft.VisualBasic.Hex(randomArg)
                retStr.Append(hexRandom.Substring(countArgAdded, 1)) : countArgAdded += 1
            End If
        Next
        Return retStr.ToString.ToUpper
    End Function

    ''' <summary>
    ''' inData(0) holds the right half of the code and inData(1) the left half. The method
    ''' regenerates the same key stream. At round 11 it undoes the final steps in reverse order
    ''' (rotate left, XOR, byte swap). Rounds 1 and 0 then remove the loop XORs, and after the loop
    ''' a left rotation by rotateBy plus a byte swap undo the first step.
    ''' </summary>
    Private Shared Function DecryptData(ByVal inData() As UInt32) As UInt32()
        Dim keySchedule As UInt32 = 0
        Dim keyRight As UInt32 = 0
        Dim keyLeft As UInt32 = 0
        Dim currentKey As UInt32 = 0
        Dim temp1 As UInt32 = 0
        Dim temp As UInt32 = 0
        Dim rotateBy As Byte = 0
        Dim finalRotateBy As UInt16 = 0
        Dim xorMask As UInt32 = 0
        Dim returnedVoid As UInt32 = 0
        Dim outData(1) As UInt32
        outData(0) = inData(0)
        outData(1) = inData(1)
        'unprotected key (keySchedule)
        keyLeft = _key(0)
        keyRight = _key(1)
        'setup key
        keySchedule = UInt32Addition(keyLeft, keyRight) Xor &HA5A5A5A5UI
        rotateBy = CByte(keySchedule And &H1FUI)
        currentKey = UInt32Addition(&H3A5C3A5CUI, rotateBy)
        For i As Int32 = 17 To 0 Step -1
            keyLeft = CType(36969L * (keyLeft And &HFFFFUI) + (keyLeft >> 16), UInt32)
            keyRight = CType(29969L * (keyRight And &HFFFFUI) + (keyRight >> 16), UInt32)
            keySchedule = CType(30903L * keySchedule And &HFFFFFFFFL, UInt32)
            currentKey = currentKey Xor currentKey << 2
            currentKey = currentKey Xor currentKey >> 7
            currentKey = currentKey Xor currentKey << 25
            xorMask = CType((((CLng(keyLeft << 16) + keyRight) Xor keySchedule) + currentKey) And &HFFFFFFFFL, UInt32)
            If i < 2 Then outData(i) = outData(i) Xor xorMask
            If i = 11 Then
                finalRotateBy = CUShort(xorMask And &H1FUI)
                returnedVoid = UInt32Addition(currentKey, keySchedule)
                'rot left
                outData(0) = (outData(0) << finalRotateBy And &HFFFFFFFFUI Or outData(0) >> (32 - finalRotateBy) And &HFFFFFFFFUI) And &HFFFFFFFFUI Xor returnedVoid
                'rot left
                outData(1) = (outData(1) << finalRotateBy And &HFFFFFFFFUI Or outData(1) >> (32 - finalRotateBy) And &HFFFFFFFFUI) And &HFFFFFFFFUI Xor (returnedVoid Xor &HAB5A7B5AUI)
                temp1 = outData(0) And &HFF00FF00UI
                temp = outData(0) And &HFF00FFUI
                outData(0) = temp1 >> 8 Or temp << 8
                temp1 = outData(1) And &HFF00FF00UI
                temp = outData(1) And &HFF00FFUI
                outData(1) = temp1 >> 8 Or temp << 8
            End If
        Next
        temp = outData(0) << rotateBy Or outData(0) >> (32 - rotateBy)
        temp1 = temp And &HFF00FFUI : temp = temp And &HFF00FF00UI
        outData(0) = temp >> 8 Or temp1 << 8
        temp = outData(1) << rotateBy Or outData(1) >> (32 - rotateBy)
        temp1 = temp And &HFF00FFUI : temp = temp And &HFF00FF00UI
        outData(1) = temp >> 8 Or temp1 << 8
        Return outData
    End Function

#Region "SHUFFLE / DESHUFFLE HW IDS"

    ''' <summary>
    ''' The sum is built in 64 bits and only the low 32 are kept, so it wraps instead of
    ''' overflowing; e.g. &amp;HFFFFFFFF + 2 gives 1.
    ''' </summary>
    Private Shared Function UInt32Addition(ByVal val1 As UInt32, ByVal val2 As UInt32) As UInt32
        Dim result As UInt64
        result = result + val1
        result = result + val2
        Return CType(result And &HFFFFFFFFUL, UInt32)
    End Function

    ''' <summary>
    ''' This precomputes the size - 1 swap targets of a Fisher-Yates shuffle from a Random seeded
    ''' with key, so Shuffle and DeShuffle get the same swaps for the same seed. exchanges(k)
    ''' belongs to position size - 1 - k and lies in 0..size - 1 - k.
    ''' </summary>
    Private Shared Function GetShuffleExchanges(ByVal size As Int32, ByVal key As Int32) As Int32()
        Dim exchanges(size - 2) As Int32
        Dim rnd As New Random(key)
        For i As Int32 = size - 1 To 1 Step -1
            Dim [next] As Int32 = rnd.Next(i + 1)
            exchanges(size - 1 - i) = [next]
        Next
        Return exchanges
    End Function

    Private Shared Function Shuffle(ByVal toShuffle As String, ByVal key As Int32) As String
        Dim size As Int32 = toShuffle.Length
        Dim charArray() As Char = toShuffle.ToCharArray()
        Dim exchanges() As Int32 = GetShuffleExchanges(size, key)
        For i As Int32 = size - 1 To 1 Step -1
            Dim [next] As Int32 = exchanges(size - 1 - i)
            Dim tmp As Char = charArray(i)
            charArray(i) = charArray([next])
            charArray([next]) = tmp
        Next
        Return New String(charArray)
    End Function

    ''' <summary>
    ''' The same swaps are replayed in the opposite order, from position 1 up, which undoes Shuffle
    ''' because each swap is its own inverse.
    ''' </summary>
    Private Shared Function DeShuffle(ByVal shuffled As String, ByVal key As Int32) As String
        Dim size As Int32 = shuffled.Length
        Dim charArray() As Char = shuffled.ToCharArray()
        Dim exchanges() As Int32 = GetShuffleExchanges(size, key)
        For i As Int32 = 1 To size - 1
            Dim [next] As Int32 = exchanges(size - i - 1)
            Dim tmp As Char = charArray(i)
            charArray(i) = charArray([next])
            charArray([next]) = tmp
        Next
        Return New String(charArray)
    End Function

#End Region

    Public Class LicValues
        Public HCModule As LicModules
        Public Enabled As Boolean
        Public Sub New(ByVal inHCModule As LicModules, ByVal inEnabled As Boolean)
            Me.HCModule = inHCModule
            Me.Enabled = inEnabled
        End Sub
    End Class

    Public Class Formating
        ''' <summary>
        ''' A dash goes before every fourth character: "ABCDEFGH12" becomes "ABCD-EFGH-12", so a
        ''' 20-character code shows as five groups of four.
        ''' </summary>
        Public Shared Function FormatCode(inCode As String) As String
            If inCode = "" Then Return ""
            Dim tmp As String = ""
            For i As Int32 = 0 To inCode.Length - 1
                If i > 0 And (i Mod 4 = 0) Then tmp = tmp & "-"
                tmp = tmp & inCode.Substring(i, 1)
            Next
            Return tmp
        End Function
    End Class

    Public Shared Function GenerateLicenseCode(ByVal modules As UInt32, ByVal publicKey As String) As String
        Dim licCheckSum As JugglerLicenser.CheckSum = JugglerLicenser.CheckSum.License
        ' ReadLicenseModules subtracts the checksum again and accepts the code only when exactly 1
        ' remains; any other result yields an empty list.
        Dim licControlBits As UInt32 = licCheckSum + 1
        SetKey(publicKey, licCheckSum)
        Return EncryptData(modules, licControlBits)
    End Function

    ''' <summary>
    ''' Separators are stripped and exactly 20 hex digits are required; otherwise the result is an
    ''' empty list. If the control word checks out, the method returns one LicValues per bit, from
    ''' the highest set bit down to bit 0. E.g. bits 5 give "101", which yields Pro enabled, Juggler
    ''' disabled and Basic enabled. A value of 0 gives a single disabled Basic entry.
    ''' </summary>
    Public Shared Function ReadLicenseModules(decryptKey As String, licenseCode As String, checkSum As CheckSum) As List(Of LicValues)
        Dim LicCollModules As New List(Of LicValues)
        licenseCode = GetClearCode(licenseCode)
        If Len(licenseCode) <> 20 Then Return LicCollModules
        Dim licModuleBits As UInt32 = 0
        Dim licControlBits As UInt32 = 0
        ParseLicense(decryptKey, licenseCode, checkSum, licModuleBits, licControlBits)
        If licControlBits = 1 Then
            Dim bin_value As String = Convert.ToString(licModuleBits, 2)
            Dim c() As Char = bin_value.ToCharArray()
            ' Convert.ToString writes the most significant bit first, so after reversing, c(i)
            ' holds bit i.
            System.Array.Reverse(c)
            For i As Int32 = c.Length - 1 To 0 Step -1
                Dim tmp As LicValues = New LicValues(CType(i, LicModules), CInt(c(i).ToString) = 1)
                LicCollModules.Add(tmp)
            Next
        End If
        Return LicCollModules
    End Function

    ''' <summary>
    ''' Seed digits are separated from cipher digits using ShuffleKeyPositions, and the seed is
    ''' parsed as hex. The 16 cipher digits are then deshuffled and split, with the right eight as
    ''' word 0 and the left eight as word 1, matching the order EncryptData wrote them.
    ''' </summary>
    Private Shared Sub ParseLicense(decryptKey As String, license As String, licCheckSum As CheckSum, ByRef licModuleBits As UInt32, ByRef licControlBits As UInt32)
        licModuleBits = 0
        licControlBits = 0
        Dim sbShuffleindex As New System.Text.StringBuilder
        Dim sbLicense As New System.Text.StringBuilder
        Dim licArr() As Char = license.ToCharArray
        For i As Int32 = 0 To licArr.Length - 1
            If Array.IndexOf(ShuffleKeyPositions, i) < 0 Then 'Intra in license
                sbLicense.Append(licArr(i))
            Else 'Intra in shuffle index
                sbShuffleindex.Append(licArr(i))
            End If
        Next
        license = sbLicense.ToString()
        Dim strShuffleIndex As String = sbShuffleindex.ToString()
        Dim shuffleIndex As Int32 = Convert.ToInt32(strShuffleIndex, 16)
        license = DeShuffle(Microsoft.VisualBasic.Right(license, 16), shuffleIndex)
        Dim val1 As UInt32 = Convert.ToUInt32(Microsoft.VisualBasic.Right(license, 8), 16)
        Dim val2 As UInt32 = Convert.ToUInt32(Microsoft.VisualBasic.Left(license, 8), 16)
        Dim arrIn(1) As UInt32
        arrIn(0) = val1
        arrIn(1) = val2
        SetKey(decryptKey, licCheckSum)
        Dim arrOut() As UInt32 = DecryptData(arrIn)
        ' Outputs are set only when licCheckSum is a declared CheckSum value; otherwise both stay
        ' 0 and ReadLicenseModules returns an empty list.
        For Each ult As UInt32 In [Enum].GetValues(GetType(CheckSum))
            If licCheckSum = ult Then
                licModuleBits = arrOut(0)
                ' If the subtraction throws, for instance on overflow when the decrypted word is
                ' below the checksum, the control bits stay 0, and the check fails.
                Try
                    licControlBits = arrOut(1) - licCheckSum
                Catch
                End Try
                Exit For
            End If
        Next
    End Sub

    ''' <param name="licenseCode">The license code to be extracted only to hex chars</param>
    Public Shared Function GetClearCode(licenseCode As String) As String
        ' Only hex digits are kept, uppercased, so "ab12-cd 34" becomes "AB12CD34".
        If licenseCode = "" Then Return ""
        Dim sbClearCode As New System.Text.StringBuilder
        Dim permittedChars() As Char = "0123456789abcdefABCDEF".ToCharArray()
        For Each ch As Char In licenseCode.ToCharArray
            If Array.IndexOf(permittedChars, ch) > -1 Then sbClearCode.Append(ch)
        Next
        Return sbClearCode.ToString.ToUpper
    End Function

    ''' <summary>
    ''' Members are visited in ascending LicModules order, and the input is scanned once per member.
    ''' Entries for the same module keep their input order, and every element must be a LicValues or
    ''' the For Each cast throws.
    ''' </summary>
    Public Shared Function SortModules(ByVal LicenseModules As ArrayList) As ArrayList
        Dim sortedLicenseModules As New ArrayList
        For Each moduleIndex As Integer In [Enum].GetValues(GetType(LicModules))
            GetNextModule(sortedLicenseModules, LicenseModules, moduleIndex)
        Next
        Return sortedLicenseModules
    End Function

    Private Shared Sub GetNextModule(ByRef sortedLicenseModules As ArrayList, ByVal moduleList As ArrayList, ByVal moduleIndex As Integer)
        For Each lv As LicValues In moduleList
            If lv.HCModule = moduleIndex Then sortedLicenseModules.Add(lv)
        Next
    End Sub

End Class
End Namespace
