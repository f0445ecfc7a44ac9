Imports System.Collections.Specialized
Imports System.Globalization
Imports System.Security.Cryptography
Imports System.Text
Imports System.Web.HttpUtility

Namespace Components
    ''' <summary>
    ''' A NameValueCollection whose entire contents, plus an expiry stamp, travel as one encrypted,
    ''' URL-encoded token. EncryptedString produces the token, and the string constructor rebuilds
    ''' the collection from it.
    ''' </summary>
    Public Class SecureQueryString
        Inherits NameValueCollection

#Region " Constructors "
        Public Sub New()
            MyBase.New()
        End Sub

        ''' <summary>
        ''' Expects the Base64 text that existed before UrlEncode was applied. A malformed or
        ''' undecryptable token raises InvalidQueryStringException from Decrypt. A stamp earlier
        ''' than Date.Now raises ExpiredQueryStringException. A token without a stamp leaves
        ''' ExpireTime at Date.MaxValue.
        ''' </summary>
        Public Sub New(ByVal encryptedString As String)
            MyBase.New()
            ' Field initializers (IV, _ExpireTime) have already run after MyBase.New, so Decrypt
            ' has its IV here. Deserialize replaces _ExpireTime only when a stamp is present.
            Deserialize(Decrypt(encryptedString))
            ' Example: a token built with ExpireTime = Date.Now.AddMinutes(20) passes here for
            ' twenty minutes and throws afterwards.
            If ExpireTime < Date.Now Then
                Throw New ExpiredQueryStringException
            End If
        End Sub
#End Region

#Region " Private Shared Constant And Variable "
        Private Const TimeStampKey As String = "__TimeStamp__"
        Private Const CryptoKey As String = "CRYPTO_KEY_PLACEHOLDER"
        ''' <summary>
        ''' Date.MaxValue means no expiry; Serialize writes this value as the stamp on every call.
        ''' </summary>
        Private _ExpireTime As DateTime = Date.MaxValue
        ''' <summary>
        ''' Eight bytes, one TripleDES block. Encrypt and Decrypt must share this IV and the key
        ''' derivation, or decryption fails.
        ''' </summary>
        Private ReadOnly IV As Byte() = New Byte(7) {240, 3, 45, 29, 0, 76, 173, 59}

#End Region

#Region " Public Properties "
        Public ReadOnly Property EncryptedString() As String
            Get
                ' Base64 can contain +, / and =, so it is URL-encoded for a query string. Each
                ' read re-serializes and re-encrypts the current contents.
                Return UrlEncode(Encrypt(Serialize))
            End Get
        End Property

        Public Property ExpireTime() As DateTime
            Get
                Return _ExpireTime
            End Get
            Set(ByVal value As DateTime)
                _ExpireTime = value
            End Set
        End Property
#End Region

#Region " Private Functions (Encryption/Decryption, Serialization/Deserialization) "
        Private Function Encrypt(ByVal serializedQueryString As String) As String

            ' ASCII loses nothing here, because EscapeDataString percent-encodes non-ASCII
            ' characters and the en-US stamp is plain ASCII.
            Dim inputBytes As Byte() = System.Text.Encoding.ASCII.GetBytes(serializedQueryString)
            Dim des As New TripleDESCryptoServiceProvider()
            Dim hashmd5 As New MD5CryptoServiceProvider()

            ' The MD5 digest is 16 bytes, a valid TripleDES key length, so a key string of any
            ' length fits.
            des.Key = hashmd5.ComputeHash(Encoding.ASCII.GetBytes(CryptoKey))
            des.IV = Me.IV

            Return Convert.ToBase64String(des.CreateEncryptor.TransformFinalBlock( _
                inputBytes, 0, inputBytes.Length))
        End Function

        Private Function Decrypt(ByVal encryptedQueryString As String) As String
            Try
                Dim inputBytes As Byte() = Convert.FromBase64String(encryptedQueryString)
                Dim des As New TripleDESCryptoServiceProvider()
                Dim hashmd5 As New MD5CryptoServiceProvider()

                des.Key = hashmd5.ComputeHash(Encoding.ASCII.GetBytes(CryptoKey))
                des.IV = Me.IV

                ' Invalid Base64 raises FormatException and bad padding raises
                ' CryptographicException; both are turned into InvalidQueryStringException.
                Return Encoding.ASCII.GetString(des.CreateDecryptor().TransformFinalBlock( _
                    inputBytes, 0, inputBytes.Length))
            Catch ex As CryptographicException
                Throw New InvalidQueryStringException
            Catch ex As FormatException
                Throw New InvalidQueryStringException
            End Try
        End Function

        Private Sub Deserialize(ByVal decryptedQueryString As String)
            ' Pairs without exactly one '=' are skipped. Serialize percent-encoded '=' and '&'
            ' inside keys and values, so those characters never split a pair. Add appends, so a
            ' repeated key gathers several values.
            For Each param As String In decryptedQueryString.Split("&"c)
                Dim name_value As String() = param.Split("="c)
                If name_value.Length = 2 Then
                    Me.Add(Uri.UnescapeDataString(name_value(0)), Uri.UnescapeDataString(name_value(1)))
                End If
            Next

            ' Parses with the same en-US culture Serialize used, so the result does not depend on
            ' server culture. The stamp stays in the collection; Serialize skips it and rewrites
            ' it from _ExpireTime.
            Dim ci As New CultureInfo("en-US", False)
            If Not Me(TimeStampKey) Is Nothing Then
                _ExpireTime = DateTime.Parse(Me(TimeStampKey), ci)
            End If
        End Sub

        Private Function Serialize() As String
            Dim queryStringBuild As New StringBuilder
            Dim key As String
            ' Me(key) joins a key's several values with commas, so they come back as a single
            ' value. A key whose value is Nothing makes EscapeDataString throw.
            For Each key In Me.AllKeys
                If key = TimeStampKey Then Continue For
                queryStringBuild.Append(Uri.EscapeDataString(key))
                queryStringBuild.Append("=")
                queryStringBuild.Append(Uri.EscapeDataString(Me(key)))
                ' Every pair ends with '&', so the stamp appended after the loop is always the
                ' last pair.
                queryStringBuild.Append("&")
            Next
            queryStringBuild.Append(TimeStampKey)
            queryStringBuild.Append("=")
            Dim ci As New CultureInfo("en-US", False)
            ' Uses the en-US general format, e.g. Date.MaxValue gives 12/31/9999 11:59:59 PM.
            ' Fractions of a second are dropped.
            queryStringBuild.Append(_ExpireTime.ToString(ci))

            Return queryStringBuild.ToString
        End Function

#End Region

        Public Overrides Function ToString() As String
            ' Lets the object be concatenated straight into a URL as its token.
            Return EncryptedString
        End Function

    End Class

End Namespace

Namespace Components
    ''' <summary>
    ''' Raised by Decrypt when the token is not Base64 or does not decrypt.
    ''' </summary>
    Public Class InvalidQueryStringException
        Inherits Exception

        Public Sub New()
            MyBase.New()
        End Sub

    End Class
End Namespace

Namespace Components
    ''' <summary>
    ''' Raised by the SecureQueryString constructor when the decoded stamp lies in the past.
    ''' </summary>
    Public Class ExpiredQueryStringException
        Inherits Exception

        Public Sub New()
            MyBase.New()
        End Sub

    End Class
End Namespace
