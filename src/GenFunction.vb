''' <summary>
''' GenFunction - General functions used by AppSecurity: log file, text encryption, date parsing
''' </summary>
''' <remarks></remarks>
Public Class GenFunction

    ''' <summary>
    ''' Appends one dated line to Security.log in the program's folder. Called from Catch blocks,
    ''' so a failure to write is swallowed.
    ''' </summary>
    Public Sub AddToLogFile(ByVal strMessage As String, ByVal strSource As String, ByVal strDetail As String)
        Try
            Dim strLine As String = String.Join(" ", DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture), strMessage, strSource, strDetail).TrimEnd()
            IO.File.AppendAllText(IO.Path.Combine(AppContext.BaseDirectory, "Security.log"), strLine & Environment.NewLine)
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Encrypts with AES, the key being the SHA-256 hash of strKey. The result is the IV followed
    ''' by the cipher text, as Base64.
    ''' </summary>
    Public Function EncryptText(ByVal strText As String, ByVal strKey As String) As String
        Using _Aes As Aes = Aes.Create()
            _Aes.Key = SHA256.HashData(Encoding.UTF8.GetBytes(strKey))
            Dim bytData() As Byte = _Aes.EncryptCbc(Encoding.UTF8.GetBytes(strText), _Aes.IV)
            Return Convert.ToBase64String(_Aes.IV.Concat(bytData).ToArray())
        End Using
    End Function

    ''' <summary>
    ''' Reverses EncryptText. Throws when the text is not Base64 or the key is not the one used.
    ''' </summary>
    Public Function DecryptText(ByVal strText As String, ByVal strKey As String) As String
        Dim bytData() As Byte = Convert.FromBase64String(strText)
        Using _Aes As Aes = Aes.Create()
            _Aes.Key = SHA256.HashData(Encoding.UTF8.GetBytes(strKey))
            Return Encoding.UTF8.GetString(_Aes.DecryptCbc(bytData.Skip(16).ToArray(), bytData.Take(16).ToArray()))
        End Using
    End Function

    ''' <summary>
    ''' Parses strDate exactly in strFormat, invariant culture. False when it does not fit.
    ''' </summary>
    Public Function ConvertToDate(ByVal strDate As String, ByRef dtResult As Date, ByVal strFormat As String) As Boolean
        Return Date.TryParseExact(strDate, strFormat, CultureInfo.InvariantCulture, DateTimeStyles.None, dtResult)
    End Function

End Class
