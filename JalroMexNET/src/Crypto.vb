Imports System.Security.Cryptography.X509Certificates
Imports Org.BouncyCastle.Cms
Imports Org.BouncyCastle.Security

''' <summary>
''' Certificate stores, licence counts and CMS encryption for certificates.
''' </summary>
Public Module Crypto

    ''' <summary>
    ''' The certificates of the stores that StoreMask switches on, one character a store, "1" on
    ''' and "0" off: the first is the local machine's personal store (My), the second the current
    ''' user's. With IsSignatureEnabledOnly, only certificates whose key usage allows digital
    ''' signatures (or that name no key usage) are given.
    ''' </summary>
    Public ReadOnly Property AllChoosenCerts(Optional ByVal StoreMask As String = "01", Optional ByVal IsSignatureEnabledOnly As Boolean = False) As X509Certificate2Collection
        Get
            Dim Result As New X509Certificate2Collection
            Dim Locations() As StoreLocation = {StoreLocation.LocalMachine, StoreLocation.CurrentUser}
            For i As Integer = 0 To Locations.Length - 1
                If Mid(StoreMask, i + 1, 1) = "1" Then
                    Dim Store As New X509Store(StoreName.My, Locations(i))
                    Store.Open(OpenFlags.ReadOnly)
                    For Each Cert As X509Certificate2 In Store.Certificates
                        If IsSignatureEnabledOnly Then
                            Dim Usage As X509KeyUsageExtension = Cert.Extensions.OfType(Of X509KeyUsageExtension)().FirstOrDefault()
                            If Usage IsNot Nothing AndAlso (Usage.KeyUsages And X509KeyUsageFlags.DigitalSignature) = 0 Then Continue For
                        End If
                        Result.Add(Cert)
                    Next
                    Store.Close()
                End If
            Next
            Return Result
        End Get
    End Property

    ''' <summary>
    ''' The number of licences the licence module reports for this library; 0 when there is none.
    ''' </summary>
    Public ReadOnly Property CrypterLicenses() As Integer
        Get
            On Error Resume Next
            CrypterLicenses = 0
            CrypterLicenses = CInt(EasyLicensing.LicenseModule.licenses("Crypter"))
            Err.Clear()
        End Get
    End Property

    Public ReadOnly Property TimeLicensed() As Boolean
        Get
            Return PlainHelper.TimeLicensed
        End Get
    End Property

    ''' <summary>
    ''' The text as CMS enveloped data (AES-256) that each of the certificates can open.
    ''' </summary>
    Public Function EncryptWithCerts(ByVal Text As String, ByVal Certs As X509Certificate2Collection) As Byte()
        Dim Generator As New CmsEnvelopedDataGenerator
        For Each Cert As Org.BouncyCastle.X509.X509Certificate In Certificates.BC_Certificates(Certs)
            Generator.AddKeyTransRecipient(Cert)
        Next
        Dim Content As New CmsProcessableByteArray(System.Text.Encoding.UTF8.GetBytes(Text))
        Return Generator.Generate(Content, CmsEnvelopedGenerator.Aes256Cbc).GetEncoded()
    End Function

    ''' <summary>
    ''' Opens CMS enveloped data with the private key of a certificate in the stores that it was
    ''' made for. Raises CmsException when no such key is there.
    ''' </summary>
    Public Function DecryptWithCerts(ByVal Data() As Byte) As String
        Dim Enveloped As New CmsEnvelopedData(Data)
        For Each Cert As X509Certificate2 In AllChoosenCerts("11")
            Dim Key As Security.Cryptography.AsymmetricAlgorithm = If(Cert.HasPrivateKey, Cert.PrivateKey, StoredKey(Cert))
            If Key Is Nothing Then Continue For
            Dim Recipient As RecipientInformation = Enveloped.GetRecipientInfos().GetFirstRecipient(New RecipientID With {.Issuer = DotNetUtilities.FromX509Certificate(Cert).IssuerDN, .SerialNumber = New Org.BouncyCastle.Math.BigInteger(1, Cert.GetSerialNumber().Reverse().ToArray())})
            If Recipient IsNot Nothing Then
                Return System.Text.Encoding.UTF8.GetString(Recipient.GetContent(DotNetUtilities.GetKeyPair(Key).Private))
            End If
        Next
        Throw New CmsException("No private key in the stores opens this data.")
    End Function

    ''' <summary>
    ''' The key in the key container named after the certificate's hash, where Mono's store keeps
    ''' it (CreateCertificate puts it there); Nothing when there is none.
    ''' </summary>
    Private Function StoredKey(ByVal Cert As X509Certificate2) As Security.Cryptography.AsymmetricAlgorithm
        Try
            Dim Key As New Security.Cryptography.RSACryptoServiceProvider(New Security.Cryptography.CspParameters With {.KeyContainerName = Cert.Thumbprint, .Flags = Security.Cryptography.CspProviderFlags.UseExistingKey})
            If Key.ToXmlString(False) = Cert.PublicKey.Key.ToXmlString(False) Then Return Key
            ' A container made just now holds a new key, not the certificate's: it is dropped.
            Key.PersistKeyInCsp = False
            Key.Clear()
        Catch Ex As Security.Cryptography.CryptographicException
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Makes a self-signed certificate (RSA 2048, SHA-256, ten years) with its private key for
    ''' Subject ("CN=" is put before a plain name) and puts it in the current user's personal store.
    ''' </summary>
    Public Function CreateCertificate(ByVal Subject As String) As X509Certificate2
        Dim KeyGenerator As New Org.BouncyCastle.Crypto.Generators.RsaKeyPairGenerator
        KeyGenerator.Init(New Org.BouncyCastle.Crypto.KeyGenerationParameters(New SecureRandom, 2048))
        Dim Keys As Org.BouncyCastle.Crypto.AsymmetricCipherKeyPair = KeyGenerator.GenerateKeyPair()
        Dim Name As New Org.BouncyCastle.Asn1.X509.X509Name(If(InStr(Subject, "=") > 0, Subject, "CN=" & Subject))
        Dim Generator As New Org.BouncyCastle.X509.X509V3CertificateGenerator
        Generator.SetSerialNumber(New Org.BouncyCastle.Math.BigInteger(64, New SecureRandom))
        Generator.SetIssuerDN(Name)
        Generator.SetSubjectDN(Name)
        Generator.SetNotBefore(Date.UtcNow.AddDays(-1))
        Generator.SetNotAfter(Date.UtcNow.AddYears(10))
        Generator.SetPublicKey(Keys.Public)
        Generator.AddExtension(Org.BouncyCastle.Asn1.X509.X509Extensions.KeyUsage, True, New Org.BouncyCastle.Asn1.X509.KeyUsage(Org.BouncyCastle.Asn1.X509.KeyUsage.DigitalSignature Or Org.BouncyCastle.Asn1.X509.KeyUsage.KeyEncipherment Or Org.BouncyCastle.Asn1.X509.KeyUsage.DataEncipherment))
        Dim Signed As Org.BouncyCastle.X509.X509Certificate = Generator.Generate(New Org.BouncyCastle.Crypto.Operators.Asn1SignatureFactory("SHA256WITHRSA", Keys.Private))
        ' The certificate goes into the store together with its key through a PKCS#12 file.
        Dim Pfx As Org.BouncyCastle.Pkcs.Pkcs12Store = New Org.BouncyCastle.Pkcs.Pkcs12StoreBuilder().Build()
        Pfx.SetKeyEntry("key", New Org.BouncyCastle.Pkcs.AsymmetricKeyEntry(Keys.Private), {New Org.BouncyCastle.Pkcs.X509CertificateEntry(Signed)})
        Dim PfxBytes As New IO.MemoryStream
        Pfx.Save(PfxBytes, "pfx".ToCharArray(), New SecureRandom)
        Dim Cert As New X509Certificate2(PfxBytes.ToArray(), "pfx", X509KeyStorageFlags.Exportable Or X509KeyStorageFlags.PersistKeySet Or X509KeyStorageFlags.UserKeySet)
        ' Mono's store finds a certificate's key in the key container named after its hash.
        Dim Container As New Security.Cryptography.RSACryptoServiceProvider(New Security.Cryptography.CspParameters With {.KeyContainerName = Cert.Thumbprint})
        Container.ImportParameters(DotNetUtilities.ToRSAParameters(CType(Keys.Private, Org.BouncyCastle.Crypto.Parameters.RsaPrivateCrtKeyParameters)))
        Container.PersistKeyInCsp = True
        Dim Store As New X509Store(StoreName.My, StoreLocation.CurrentUser)
        Store.Open(OpenFlags.ReadWrite)
        Store.Add(Cert)
        Store.Close()
        Return Cert
    End Function

End Module

''' <summary>
''' Certificates converted for the PDF library.
''' </summary>
Module Certificates

    ''' <summary>
    ''' The certificates in a comma-separated list of certificate files, DER or PEM.
    ''' </summary>
    Public Function BC_Certificates(ByVal CSVPathList As String) As Org.BouncyCastle.X509.X509Certificate()
        Dim Parser As New Org.BouncyCastle.X509.X509CertificateParser
        Dim Result As New List(Of Org.BouncyCastle.X509.X509Certificate)
        For Each CertPath As String In Split(CSVPathList, ",")
            If Trim(CertPath) <> "" Then Result.Add(Parser.ReadCertificate(IO.File.ReadAllBytes(Trim(CertPath))))
        Next
        Return Result.ToArray()
    End Function

    Public Function BC_Certificates(ByVal Certs As X509Certificate2Collection) As Org.BouncyCastle.X509.X509Certificate()
        Return Certs.Cast(Of X509Certificate2)().Select(Function(Cert) DotNetUtilities.FromX509Certificate(Cert)).ToArray()
    End Function

End Module
