' Normalises license phone IDs (LICIDs) and resolves a phone's status against an activation key's
' list of phone IDs. ParseLICID derives the left part of a LICID, the text before its last dash.
' GetPhoneStatus uses that left part as a fallback: it tries the current LICID, then the previous
' one, then the left part. When one of the last two matches, the entry is moved to the current
' LICID both in storage and in memory. It can then register the LICID as a new phone.
Imports AutoprovLibs.v1.KeysLicense.Autoprovisioning
Imports HelpersObnorelPublic

Namespace HelpersAutoprov
Public Class LICID
    ''' <summary>
    ''' For example, "AB-12-0000" becomes "AB-12" with left part "AB-12", while "AB-12-34" stays as
    ''' it is with left part "AB-12". An empty or Nothing LICID, or one without a dash, leaves
    ''' LICID_Left untouched.
    ''' </summary>
    Public Shared Sub ParseLICID(ByRef LICID As String,
                             ByRef LICID_Left As String)
        If LICID > "" Then
            If LICID.Contains("-") Then
                Dim buff As String() = Split(LICID, "-")
                If buff(buff.Length - 1) = "0000" Then
                    LICID = LICID.Substring(0, LICID.LastIndexOf("-"))
                    LICID_Left = LICID
                Else
                    LICID_Left = LICID.Substring(0, LICID.LastIndexOf("-"))
                End If
            End If
        End If
    End Sub
    ''' <summary>
    ''' Returns NotSet when the key is Nothing or no entry matches. Registration below does not
    ''' change the returned value.
    ''' </summary>
    Public Shared Function GetPhoneStatus(ByRef activationKey As JugglerKey, LICID As String, LICID_Left As String, previousLICID As String, registerIfLICIDNotFound As Boolean) As Enums.PhoneStatus
        Dim sRes As Enums.PhoneStatus = Enums.PhoneStatus.NotSet
        If Not activationKey Is Nothing Then
            Dim fPhoneID As JugglerKey.JugglerKeyPhoneID = Nothing
            'Provo con la LICID attuale
            fPhoneID = activationKey.PhoneIDs.Find(Function(x) x.PhoneId = LICID)
            If Not fPhoneID Is Nothing Then
                sRes = fPhoneID.PhoneStatus
            Else
                'Provo con la precedente
                fPhoneID = activationKey.PhoneIDs.Find(Function(x) Not String.IsNullOrEmpty(x.PhoneId) And x.PhoneId = previousLICID)
                If Not fPhoneID Is Nothing Then
                    Queries.Licensing.UpdatePhoneID(fPhoneID.GUID, activationKey.LicenseKey, previousLICID, LICID)
                    fPhoneID.PhoneId = LICID
                    ' GUID and MD5 are rebuilt from the new LICID so the in-memory entry matches
                    ' the renamed record.
                    fPhoneID.GUID = Crypt.MD5.MD5Hash(activationKey.LicenseKey & LICID)
                    fPhoneID.MD5 = Crypt.MD5.MD5Hash(LICID)
                    sRes = fPhoneID.PhoneStatus
                Else
                    fPhoneID = activationKey.PhoneIDs.Find(Function(x) Not String.IsNullOrEmpty(x.PhoneId) And x.PhoneId = LICID_Left)
                    If Not fPhoneID Is Nothing Then
                        Queries.Licensing.UpdatePhoneID(fPhoneID.GUID, activationKey.LicenseKey, LICID_Left, LICID)
                        fPhoneID.PhoneId = LICID
                        fPhoneID.GUID = Crypt.MD5.MD5Hash(activationKey.LicenseKey & LICID)
                        fPhoneID.MD5 = Crypt.MD5.MD5Hash(LICID)
                        sRes = fPhoneID.PhoneStatus
                    End If
                End If
            End If
        End If
        ''PhoneID non trovata, provo a registrarla
        If registerIfLICIDNotFound AndAlso Not activationKey Is Nothing Then
            ' Because a migrated entry now carries LICID, it blocks registration. The cap allows
            ' registration while the count is at most ceiling(LicenseCounter × Factor), e.g. 5 ×
            ' 1.2 gives 6.
            If activationKey.PhoneIDs.Find(Function(x) x.PhoneId = LICID) Is Nothing AndAlso activationKey.PhoneIDs.Count <= Math.Ceiling(activationKey.LicenseCounter * activationKey.Factor) Then
                Dim AutoProv As New AutoprovLibs.v1.KeysLicense.Autoprovisioning
                AutoProv.RegPhone(activationKey, LICID)
            End If

        End If
        'Ritorno risultato
        Return sRes
    End Function

End Class
End Namespace
