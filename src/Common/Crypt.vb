Imports System.Security.Cryptography
Imports System.IO

Namespace Common
Public Class Crypt
    Public Shared Function CreateKey(ByVal strPassword As String) As Byte()
        'Convert strPassword to ASCII bytes and store in bteDataToHash.
        Dim bteDataToHash() As Byte = System.Text.Encoding.ASCII.GetBytes(strPassword.ToCharArray)

        'Declare what hash to use.
        Dim SHA512 As New SHA512Managed()
        'Declare bteResult and store hashed bteDataToHash.
        Dim bteResult() As Byte = SHA512.ComputeHash(bteDataToHash)
        'Declare bteKey(31).  It will hold key.
        Dim bteKey(31) As Byte
        'Use For Next to put a specific size (32 bytes) of bteResult into bteKey.
        'The 0 To 31 will put the first 256 bits of 512 bit bteResult into bteKey.
        For j As Integer = 0 To 31
            bteKey(j) = bteResult(j)
        Next
        Return bteKey

    End Function
    Public Shared Function CreateIV(ByVal strPassword As String) As Byte()
        'Convert strPassword to ASCII bytes and store in bteDataToHash.
        Dim bteDataToHash() As Byte = System.Text.Encoding.ASCII.GetBytes(strPassword.ToCharArray)

        'Declare what hash to use.
        Dim SHA512 As New SHA512Managed()
        'Declare bteResult and store hashed bteDataToHash.
        Dim bteResult() As Byte = SHA512.ComputeHash(bteDataToHash)
        'Declare bteIV(15).  It will hold IV.
        Dim bteIV(15) As Byte
        'Use For Next to put a specific size (16 bytes) of bteResult into bteIV.
        'The 32 To 47 will put the next 128 bits of 512 bit bteResult into bteIV.
        For j As Integer = 32 To 47
            bteIV(j - 32) = bteResult(j)
        Next
        Return bteIV

    End Function

    Public Shared Function WriteSolutionEncrypted(ByRef ms As MemoryStream, ByVal strPass As String, ByRef fs As FileStream) As Boolean
        Dim bteKey() As Byte
        bteKey = CreateKey(strPass)
        Dim bteIV() As Byte
        bteIV = CreateIV(strPass)
        Dim rijndael As New RijndaelManaged

        Dim csEncrypt As CryptoStream = New CryptoStream(fs, rijndael.CreateEncryptor(bteKey, bteIV), CryptoStreamMode.Write)

        ' Write encrypted byte data back out:
        ms.Position = 0
        csEncrypt.Write(ms.GetBuffer, 0, CInt(ms.Length))

        csEncrypt.FlushFinalBlock()

        Return True

    End Function

    Public Shared Function DecryptSolution(ByRef ms As MemoryStream, ByVal strPass As String) As MemoryStream
        Dim bteKey() As Byte
        bteKey = CreateKey(strPass)
        Dim bteIV() As Byte
        bteIV = CreateIV(strPass)
        Dim rijndael As New RijndaelManaged
        Dim msDecrypt As New MemoryStream

        Dim bteBuffer() As Byte
        ReDim bteBuffer(CInt(ms.Length - 1))
        ms.Position = 0
        ms.Read(bteBuffer, 0, CInt(ms.Length))
        Dim csDecrypt As CryptoStream = New CryptoStream(msDecrypt, rijndael.CreateDecryptor(bteKey, bteIV), CryptoStreamMode.Write)
        csDecrypt.Write(bteBuffer, 0, bteBuffer.Length)
        csDecrypt.FlushFinalBlock()


        msDecrypt.Position = 0
        Return msDecrypt

    End Function
    Public Shared Function GetPassword(ByVal NewPassword As Boolean) As String
        Dim pd As PasswordDialog = New PasswordDialog
        If NewPassword Then
            pd.lblDetails.Text = "The password you enter here will be used to protect your solution file. Make sure you do not lose this password, as it cannot be recovered."
        Else
            pd.lblDetails.Text = "Please enter the password you used to protect your solution file."
        End If
        If pd.ShowDialog() = DialogResult.OK Then

            Return pd.txtPassword.Text
        Else
            Return ""
        End If

    End Function
    Public Shared Function DecryptFile(ByVal FileName As String) As String

        'get password
        Dim strPass As String = CStr(licenseFunctions.getLicensedCompany())
        If strPass = "" Then
            Return ""
        End If


        ' get temp filename 
        Dim TempFile As String = Path.GetTempFileName

        ' open tmp file to write decrypted content
        Dim fsTmpOut As FileStream
        Dim fsFileIn As FileStream
        Try
            fsTmpOut = New FileStream(TempFile, FileMode.Create)


            ' open encrypted file
            fsFileIn = New FileStream(FileName, FileMode.Open)

            Dim bteBuffer(4096) As Byte
            Dim bytesRead As Integer
            Dim bytesPos As Long = 0
            Dim bytesTotal As Long = fsFileIn.Length
            ' convert password string to actual crypto key
            Dim bteKey() As Byte
            bteKey = CreateKey(strPass)
            Dim bteIV() As Byte
            bteIV = CreateIV(strPass)
            Dim rijndael As New RijndaelManaged

            Dim csDecrypt As CryptoStream = New CryptoStream(fsTmpOut, rijndael.CreateDecryptor(bteKey, bteIV), CryptoStreamMode.Write)
            While (bytesPos < bytesTotal)

                bytesRead = fsFileIn.Read(bteBuffer, 0, 4096)
                csDecrypt.Write(bteBuffer, 0, bytesRead)

                bytesPos += bytesRead

            End While
            csDecrypt.FlushFinalBlock()
            csDecrypt.Close()
            fsFileIn.Close()
            fsTmpOut.Close()

        Catch ex As Exception
            If Not fsFileIn Is Nothing Then fsFileIn.Close()
            If Not fsTmpOut Is Nothing Then fsTmpOut.Close()
            File.Delete(TempFile)
            Return ""
        End Try
        Return TempFile


    End Function

End Class
End Namespace
