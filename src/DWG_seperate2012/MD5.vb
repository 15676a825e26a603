Namespace DWG_seperate2012
Module MD5
    ''' <summary>
    ''' The MD5 hash of the string's UTF-8 bytes as 32 upper-case hex digits, the form of
    ''' vallatro_expiredCheck.MD5_Date.
    ''' </summary>
    Public Function f(ByVal str As String) As String
        Using hasher As System.Security.Cryptography.MD5 = System.Security.Cryptography.MD5.Create()
            Return BitConverter.ToString(hasher.ComputeHash(System.Text.Encoding.UTF8.GetBytes(str))).Replace("-", "")
        End Using
    End Function
End Module
End Namespace
