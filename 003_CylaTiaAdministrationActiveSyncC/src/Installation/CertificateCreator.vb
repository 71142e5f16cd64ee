Imports System.Security.Cryptography.X509Certificates
Imports Org.BouncyCastle.Asn1.X509
Imports Org.BouncyCastle.Crypto
Imports Org.BouncyCastle.Crypto.Generators
Imports Org.BouncyCastle.Crypto.Operators
Imports Org.BouncyCastle.Math
Imports Org.BouncyCastle.Pkcs
Imports Org.BouncyCastle.Security

Namespace Global.CylaTia.Installation

    ''' <summary>
    ''' Creates self-signed server certificates (RSA 2048, SHA-256) and stores them, with their
    ''' private keys, in the local machine's personal ("My") store, where web site SSL bindings
    ''' find them.
    ''' </summary>
    Public NotInheritable Class CertificateCreator

        Private Sub New()
        End Sub

        Public Shared Function CreateSelfSignCertificate(ByVal Subject As X500DistinguishedName, ByVal ValidFrom As DateTime, ByVal ValidTo As DateTime) As X509Certificate2
            Dim Random As New SecureRandom()
            Dim KeyGenerator As New RsaKeyPairGenerator()
            KeyGenerator.Init(New KeyGenerationParameters(Random, 2048))
            Dim Keys As AsymmetricCipherKeyPair = KeyGenerator.GenerateKeyPair()

            Dim Name As New X509Name(Subject.Name)
            Dim Generator As New Org.BouncyCastle.X509.X509V3CertificateGenerator()
            Generator.SetSerialNumber(BigInteger.ProbablePrime(120, Random))
            Generator.SetIssuerDN(Name)
            Generator.SetSubjectDN(Name)
            Generator.SetNotBefore(ValidFrom.ToUniversalTime())
            Generator.SetNotAfter(ValidTo.ToUniversalTime())
            Generator.SetPublicKey(Keys.Public)
            Generator.AddExtension(X509Extensions.ExtendedKeyUsage, False, New ExtendedKeyUsage(KeyPurposeID.id_kp_serverAuth))
            Dim Issued As Org.BouncyCastle.X509.X509Certificate = Generator.Generate(New Asn1SignatureFactory("SHA256WITHRSA", Keys.Private, Random))

            ' The certificate and its key travel to the store as PKCS#12, the form it imports.
            Dim Pkcs12 As Pkcs12Store = New Pkcs12StoreBuilder().Build()
            Dim FriendlyName As String = Subject.Name
            Pkcs12.SetKeyEntry(FriendlyName, New AsymmetricKeyEntry(Keys.Private), New X509CertificateEntry() {New X509CertificateEntry(Issued)})
            Dim Password As String = Guid.NewGuid().ToString()
            Dim Pfx As Byte()
            Using Stream As New System.IO.MemoryStream()
                Pkcs12.Save(Stream, Password.ToCharArray(), Random)
                Pfx = Stream.ToArray()
            End Using

            Dim Certificate As New X509Certificate2(Pfx, Password, X509KeyStorageFlags.MachineKeySet Or X509KeyStorageFlags.PersistKeySet Or X509KeyStorageFlags.Exportable)
            Dim Store As New X509Store(StoreName.My, StoreLocation.LocalMachine)
            Store.Open(OpenFlags.ReadWrite)
            Store.Add(Certificate)
            Store.Close()

            Return Certificate
        End Function

    End Class

End Namespace
