' Shared constructor that gives the provider's license and resource caches, cipher key and IV
' buffers, license text and cached values their starting state, once per application domain before
' first use.
Imports System.ComponentModel

Namespace Licensing
    Partial Friend Class DecryptingLicenseProvider
        Inherits LicenseProvider

        Shared Sub New()
            CachedLicenses = New SortedList()
            CachedResources = New SortedList()
            LicenseBytes = New Byte() {}

            ' Key material is supplied at build time.
            Dim key As Byte() = New Byte(31) {}
            ' New Byte(31) holds 32 bytes, because Visual Basic array bounds are inclusive.
            CipherKey = key

            ' Likewise 15 gives a 16-byte buffer.
            Dim iv As Byte() = New Byte(15) {}
            CipherIV = iv

            LicenseText = ""
            CurrentLicense = Nothing
            OwnerName = ""
            ProductCode = ""
            CachedValue1 = ""
            CachedValue1Read = False
            CachedValue2 = ""
            CachedValue2Read = False
            CachedValue3 = ""
            CachedValue3Read = False
            CachedValue4 = ""
            CachedValue4Read = False
            CachedValue5 = ""
            CachedValue5Read = False
            CachedValue6 = ""
            CachedValue6Read = False
        End Sub

    End Class
End Namespace
