Imports System.Security.Cryptography

''' <summary>
''' TripleDES with a key and IV made from the given strings (their MD5 hashes). The cipher text is
''' written as hexadecimal letters and digits, so it can stand in a URL as it is.
''' </summary>
Public Class cTripleDES
    Private ReadOnly Key() As Byte
    Private ReadOnly IV() As Byte

    Public Sub New(Key As String, IV As String)
        Using Hash As MD5 = MD5.Create()
            Me.Key = Hash.ComputeHash(Encoding.UTF8.GetBytes(Key))
            Me.IV = Hash.ComputeHash(Encoding.UTF8.GetBytes(IV)).Take(8).ToArray()
        End Using
    End Sub

    Public Function EncryptToAlphaNum(PlainText As String) As String
        Using TDes As TripleDES = TripleDES.Create(), Enc As ICryptoTransform = TDes.CreateEncryptor(Key, IV)
            Dim Data() As Byte = Encoding.UTF8.GetBytes(PlainText)
            Return String.Concat(Enc.TransformFinalBlock(Data, 0, Data.Length).Select(Function(b) b.ToString("X2")))
        End Using
    End Function

    Public Function DecryptFrAlphaNum(CipherText As String) As String
        Dim Data(Len(CipherText) \ 2 - 1) As Byte
        For i = 0 To Data.Length - 1
            Data(i) = Convert.ToByte(CipherText.Substring(i * 2, 2), 16)
        Next
        Using TDes As TripleDES = TripleDES.Create(), Dec As ICryptoTransform = TDes.CreateDecryptor(Key, IV)
            Return Encoding.UTF8.GetString(Dec.TransformFinalBlock(Data, 0, Data.Length))
        End Using
    End Function
End Class
