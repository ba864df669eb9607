Namespace AutoprovSharedLibs

    Public Class Helpers

        ''' <summary>
        ''' Factor stored with a new phone licence key (ninja_keys_license_codes.Factor). The seats of
        ''' a key are Ceiling(LicenseCounter * Factor): LICID.GetPhoneStatus registers phones against
        ''' that number, and the v2017 licensing reports it as the counter of an unlimited key.
        ''' Trial keys and keys without a quantity get 1, so they have exactly their counter. Bought
        ''' keys get 1.125: a tolerance of 12.5 %, at least one seat after rounding up, for phones
        ''' that are reinstalled and register under a new id before the old one is removed. 1.125 is
        ''' exact in binary floating point, so the product has no rounding noise (1.1 * 10 gives
        ''' 11.000000000000002). Examples: 1 bought seat gives 2, 8 give 9, 10 give 12, 100 give 113.
        ''' </summary>
        Public Shared Function GetFactor(ByVal isTrial As Boolean, ByVal quantity As Integer) As Double
            If isTrial OrElse quantity <= 0 Then Return 1.0
            Return 1.125
        End Function

    End Class

End Namespace
