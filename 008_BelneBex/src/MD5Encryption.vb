Imports System.Text

Public Class MD5Encryption
    ''' <summary>
    ''' Both Encrypt and Verify reuse this as scratch, so concurrent calls on one instance share it.
    ''' </summary>
    Private EncStringBytes As Byte()
    Private Encoder As UTF8Encoding
    Private MD5Hasher As System.Security.Cryptography.MD5CryptoServiceProvider


    Public Sub New()
        Encoder = New UTF8Encoding()
        MD5Hasher = New System.Security.Cryptography.MD5CryptoServiceProvider()
    End Sub

    Public Function Encrypt(ByVal EncString As String) As String
        Dim HashString As String
        Dim rndNo As New Random
        Dim SaltValue As String
        Dim Salt As String
        SaltValue = ""

        ' The loop appends exactly four digits, each 0 to 8 because Next's upper bound is
        ' exclusive.
        While SaltValue.Length <= 3
            SaltValue = SaltValue & rndNo.Next(0, 9)
        End While
        EncStringBytes = Encoder.GetBytes(EncString & SaltValue)
        EncStringBytes = MD5Hasher.ComputeHash(EncStringBytes)
        HashString = BitConverter.ToString(EncStringBytes)
        HashString = HashString.Replace("-", vbNullString)
        ' The hex string has 32 characters, so the salt position falls between 4 and 31.
        Salt = CStr(rndNo.Next(4, HashString.Length))
        HashString = HashString.Insert(CInt(Salt), SaltValue)
        ' Padding a position such as 7 to "07" lets Verify always read two digits.
        If CDbl(Salt) < 10 Then
            Salt = "0" & Salt
        End If
        ' The position is always 4 or more, so inserting it at index 3 leaves the salt at its
        ' recorded index once Verify strips these two digits. For example, salt "1234" at 7 gives
        ' "ABC07DEFG1234H…".
        HashString = HashString.Insert(3, Salt)
        Return HashString
    End Function

    Public Function Verify(ByVal S As String, ByVal Hash As String) As Boolean
        Dim SaltPosition As Double
        Dim SaltValue As String
        Dim HashString As String

        ' Undoes Encrypt in reverse: it strips the position, then removes the salt, rehashes and
        ' compares case-sensitively. A too-short or non-numeric hash throws instead of returning
        ' False.
        SaltPosition = CDbl(Hash.Substring(3, 2))
        Hash = Hash.Remove(3, 2)
        SaltValue = Hash.Substring(CInt(SaltPosition), 4)
        Hash = Hash.Remove(CInt(SaltPosition), 4)
        EncStringBytes = Encoder.GetBytes(S & SaltValue)
        EncStringBytes = MD5Hasher.ComputeHash(EncStringBytes)
        HashString = BitConverter.ToString(EncStringBytes)
        HashString = HashString.Replace("-", vbNullString)
        If HashString = Hash Then
            Return True
        ElseIf HashString <> Hash Then
            Return False
        End If

    End Function

End Class
