Imports System.Security.Cryptography
Imports System.Text

''' <summary>
''' Hashes passwords: the text is Base64 of the hash of (password + salt) followed by the salt.
''' </summary>
Public Class clsHSA
    ''' <summary>
    ''' With salt Nothing no salt is added, so the same password always gives the same text.
    ''' </summary>
    Public Shared Function ComputeHash(ByVal chPlainText As String, ByVal chHashAlgorithm As String, ByVal salt() As Byte) As String
        If salt Is Nothing Then salt = New Byte() {}
        Dim data() As Byte = Encoding.UTF8.GetBytes(chPlainText).Concat(salt).ToArray()
        Dim hash() As Byte = HashAlgorithm.Create(chHashAlgorithm).ComputeHash(data)
        Return Convert.ToBase64String(hash.Concat(salt).ToArray())
    End Function

    ''' <summary>
    ''' True only when chPlainText, with the salt kept in chHashValue, gives chHashValue.
    ''' </summary>
    Public Shared Function VerifyHash(ByVal chPlainText As String, ByVal chHashAlgorithm As String, ByVal chHashValue As String) As Boolean
        Dim all() As Byte = Convert.FromBase64String(chHashValue)
        Dim iHashSize As Integer = HashAlgorithm.Create(chHashAlgorithm).HashSize \ 8
        If all.Length < iHashSize Then Return False
        Return ComputeHash(chPlainText, chHashAlgorithm, all.Skip(iHashSize).ToArray()) = chHashValue
    End Function
End Class
