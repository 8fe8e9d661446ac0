Namespace UTSModule.License
    ''' <summary>
    ''' A licence file: "Name=Value" lines, the last of them "Signature=" with the base64 RSA SHA-256
    ''' signature of the UTF-8 text of all lines before it, joined by line feeds. Only the issuer holds
    ''' the private key; this class holds the public one.
    ''' </summary>
    Public Class License
        Private Const PublicKeyXml As String = "<RSAKeyValue><Modulus>vcYGqwvfdfL0/e/BaQst4481HsdyyMUtb6suS5p+VMD5Hp0dc1An/2zE8cvRTTgNRyZ55ekqzsI5JNqSfU1tGrILfSEsOBkVukxMAaPxfHF5LWYcjMYUR62bNjyM8Fj5oyO44tVTLuQLxcbT0k8PWK+Sp7/kQ9DRLnVCbcnrmv43o844TJOXgZC7Unvu90liR0HANEPUpSWJMuQWV4GjOmdKTYbwHABk02mDWBRk8fCZFMhNi9a/pLUlnJCUpIGxCdVvKgfxHyRdrFOTLhXRNizCwg4ccB2DsnalZIrbKbKysCPuG+EO//WzPyanaoOXr/DQ3c3mFkV3rB9rfxk/aw==</Modulus><Exponent>AQAB</Exponent></RSAKeyValue>"
        Private ReadOnly _signedText As String
        Private ReadOnly _signature As String

        Public ReadOnly Property VendorName As String
        Public ReadOnly Property FtpPort As Integer
        Public ReadOnly Property FtpUser As String
        Public ReadOnly Property FtpPwd As String
        Public ReadOnly Property DbPort As Integer
        Public ReadOnly Property DbUser As String
        Public ReadOnly Property DbPwd As String

        Public Sub New(filePath As String)
            Dim fields As New Dictionary(Of String, String)
            Dim signedLines As New List(Of String)
            For Each line As String In File.ReadAllLines(filePath)
                Dim pos As Integer = line.IndexOf("="c)
                If pos < 0 Then Continue For
                Dim name As String = line.Substring(0, pos).Trim()
                If name = "Signature" Then
                    _signature = line.Substring(pos + 1).Trim()
                    Exit For
                End If
                fields(name) = line.Substring(pos + 1).Trim()
                signedLines.Add(line)
            Next
            _signedText = String.Join(vbLf, signedLines)

            VendorName = fields("VendorName")
            FtpPort = CInt(fields("FtpPort"))
            FtpUser = fields("FtpUser")
            FtpPwd = fields("FtpPwd")
            DbPort = CInt(fields("DbPort"))
            DbUser = fields("DbUser")
            DbPwd = fields("DbPwd")
        End Sub

        ''' <summary>Throws unless the file's signature verifies against the issuer's public key.</summary>
        Public Sub CheckLicense()
            If String.IsNullOrEmpty(_signature) Then Throw New InvalidDataException("The license is not signed")
            Using rsa As New RSACryptoServiceProvider()
                rsa.FromXmlString(PublicKeyXml)
                If Not rsa.VerifyData(Encoding.UTF8.GetBytes(_signedText), Convert.FromBase64String(_signature),
                                      HashAlgorithmName.SHA256, RSASignaturePadding.Pkcs1) Then
                    Throw New InvalidDataException("The license signature is not valid")
                End If
            End Using
        End Sub
    End Class
End Namespace
