' Groups shared helpers: a VBScript expression evaluator on one shared script control,
' password-based Rijndael encryption of streams and files, and Win32 and registry utilities. Crypt
' derives both key and IV from one SHA-512 hash of a string, so the same password or licensed
' company name that encrypted data must be given to decrypt it. WriteSolutionEncrypted and
' DecryptSolution work on memory streams, while DecryptFile streams a whole file into a temporary
' file. systemFunctions wraps user32 and advapi32 calls for screen size, window placement and user
' name, plus registry access and a locked shared Random.
Imports System.Runtime.InteropServices
Imports Microsoft.Win32
Imports System.Security.Cryptography
Imports System.IO

Namespace Common


Public NotInheritable Class Evaluator

    ''' <summary>
    ''' One script control is shared by every Evaluate call and is configured once by the shared
    ''' constructor before first use.
    ''' </summary>
    Private Shared mScriptControl As MSScriptControl.ScriptControlClass

    Shared Sub New()
        mScriptControl = New MSScriptControl.ScriptControlClass
        mScriptControl.Language = "VBScript"
        ' With AllowUI off, a script cannot display message boxes or other user interface.
        mScriptControl.AllowUI = False
    End Sub

    Public Shared Function Evaluate(ByVal s As String) As String
        Evaluate = ""

        ' Reset discards code and objects left by earlier calls, so each evaluation starts from a
        ' clean script state.
        mScriptControl.Reset()
        Try
            ' The result is converted implicitly to String; any script or conversion error is
            ' swallowed, so an empty return means either an empty result or a failure.
            Evaluate = mScriptControl.Eval(s)

        Catch ex As Exception
        End Try

    End Function

End Class

Public Class Crypt

    ''' <summary>
    ''' The key is the first 32 bytes of the 64-byte SHA-512 digest, a 256-bit key; non-ASCII
    ''' characters encode as '?', so passwords differing only in such characters give the same key.
    ''' </summary>
    Public Shared Function CreateKey(ByVal strPassword As String) As Byte()

        Dim bytKey() As Byte
        Dim bytValues() As Byte = System.Text.Encoding.ASCII.GetBytes(strPassword.ToCharArray)
        Dim sha512 As New SHA512Managed
        Dim bytHashValue() As Byte = sha512.ComputeHash(bytValues)

        ReDim bytKey(31)

        'Copy the first 32 bytes of the hash returned by the SHA512Managed object
        'into a new, 32-byte encryption key.
        For intCounter As Integer = 0 To 31
            bytKey(intCounter) = bytHashValue(intCounter)
        Next

        Return bytKey

    End Function

    Public Shared Function CreateIV(ByVal strPassword As String) As Byte()

        Dim bytIV() As Byte
        Dim bytValues() As Byte = System.Text.Encoding.ASCII.GetBytes(strPassword.ToCharArray)
        Dim sha512 As New SHA512Managed
        Dim bytHashValue() As Byte = sha512.ComputeHash(bytValues)

        ' Bytes 32 to 47 of the same digest do not overlap the key bytes, and a given password
        ' always yields the same key and IV pair.
        ReDim bytIV(15)

        'Copy bytes 32 to 47 of the hash returned by the SHA512Managed object
        'into a new, 16-byte initialization vector.
        For intCounter As Integer = 32 To 47
            bytIV(intCounter - 32) = bytHashValue(intCounter)
        Next

        Return bytIV

    End Function


    Public Shared Function WriteSolutionEncrypted(ByRef ms As MemoryStream, ByVal strPass As String, ByRef fs As FileStream) As Boolean

        Dim bytKey() As Byte = CreateKey(strPass)
        Dim bytIV() As Byte = CreateIV(strPass)
        Dim rmCipher As New RijndaelManaged
        ' RijndaelManaged defaults to a 128-bit block with CBC mode and PKCS7 padding, matching
        ' the 16-byte IV.
        Dim csEncryptor As New CryptoStream(fs, rmCipher.CreateEncryptor(bytKey, bytIV), CryptoStreamMode.Write)

        ms.Position = 0
        ' GetBuffer can return an array longer than the data, so only ms.Length bytes are written;
        ' the position reset does not affect this read.
        csEncryptor.Write(ms.GetBuffer(), 0, CInt(ms.Length))
        ' FlushFinalBlock pads and writes the last block; without it the trailing data would never
        ' reach fs, which this method leaves open for the caller.
        csEncryptor.FlushFinalBlock()

        Return True

    End Function


    Public Shared Function DecryptSolution(ByRef ms As MemoryStream, ByVal strPass As String) As MemoryStream

        Dim bytKey() As Byte = CreateKey(strPass)
        Dim bytIV() As Byte = CreateIV(strPass)
        Dim rmCipher As New RijndaelManaged
        Dim ms2 As New MemoryStream
        ' The buffer is sized to ms.Length, so the whole ciphertext is read in one call.
        Dim buffer(CInt(ms.Length - 1)) As Byte
        ms.Position = 0
        ms.Read(buffer, 0, CInt(ms.Length))

        Dim csDecryptor As New CryptoStream(ms2, rmCipher.CreateDecryptor(bytKey, bytIV), CryptoStreamMode.Write)

        csDecryptor.Write(buffer, 0, buffer.Length)
        ' A wrong password usually surfaces here as a padding error thrown to the caller.
        csDecryptor.FlushFinalBlock()
        ' Rewinding lets the caller read the plaintext from the start.
        ms2.Position = 0

        Return ms2

    End Function

    Public Shared Function GetPassword(ByVal NewPassword As Boolean) As String

        Dim dlgPass As New PasswordDialog()
        If NewPassword = True Then
            dlgPass.lblDetails.Text = "The password you enter here will be used to protect your solution file. Make sure you do not lose this password, as it cannot be recovered."
        Else
            dlgPass.lblDetails.Text = "Please enter the password you used to protect your solution file."
        End If
        ' Cancel returns "", which callers cannot tell apart from OK with an empty password box.
        If dlgPass.ShowDialog() = System.Windows.Forms.DialogResult.OK Then
            Return dlgPass.txtPassword.Text
        Else
            Return ""
        End If

    End Function

    ''' <summary>
    ''' Returns the path of a temporary file holding the plaintext, or "" when there is no licensed
    ''' company or any step throws; the company name is the password.
    ''' </summary>
    Public Shared Function DecryptFile(ByVal FileName As String) As String

        ' Attempts to decrypt a file into a temporary file

        Dim company As String = licenseFunctions.getLicensedCompany()
        If company = "" Then
            ' It's not even licensed
            Return ""
        End If

        Dim tempFile As String = System.IO.Path.GetTempFileName()

        Try

            Dim fsWrite As FileStream = New FileStream(tempFile, FileMode.Create)
            Dim fsRead As FileStream = New FileStream(FileName, FileMode.Open)
            Dim buffer(4096) As Byte
            Dim bytesRead As Integer
            Dim fileCurrentSize As Long = 0
            Dim fileLength As Long = fsRead.Length

            Dim bytKey() As Byte
            bytKey = Crypt.CreateKey(company)
            Dim bytIV() As Byte
            bytIV = Crypt.CreateIV(company)
            Dim csDecrypt As CryptoStream
            Dim rmCipher As RijndaelManaged
            rmCipher = New RijndaelManaged
            csDecrypt = New CryptoStream(fsWrite, rmCipher.CreateDecryptor(bytKey, bytIV), CryptoStreamMode.Write)

            ' Progress is counted against the source length, reading up to 4096 bytes per pass.
            While fileCurrentSize < fileLength
                bytesRead = fsRead.Read(buffer, 0, 4096)
                csDecrypt.Write(buffer, 0, bytesRead)
                fileCurrentSize += bytesRead
            End While

            ' Removing padding here fails for a mismatched key, which sends control to the Catch.
            csDecrypt.FlushFinalBlock()
            csDecrypt.Close()

            fsRead.Close()
            fsWrite.Close()

        Catch ex As Exception
            Return ""
        End Try

        Return tempFile

    End Function

End Class


Public Class systemFunctions

    <DllImport("user32.dll", EntryPoint:="GetSystemMetrics")> _
    Public Shared Function GetSystemMetrics(ByVal which As Integer) As Integer
    End Function
    ''' <summary>
    ''' Win32 metric indices for the primary screen's width and height in pixels.
    ''' </summary>
    Private Const SM_CXSCREEN As Integer = 0
    Private Const SM_CYSCREEN As Integer = 1

    <DllImport("user32.dll", EntryPoint:="SetWindowPos")> _
    Public Shared Sub SetWindowPos(ByVal hwnd As IntPtr, ByVal hwndInsertAfter As IntPtr, ByVal X As Integer, ByVal Y As Integer, ByVal width As Integer, ByVal height As Integer, ByVal flags As UInteger)
    End Sub
    ''' <summary>
    ''' A zero handle places the window at the top of the Z order.
    ''' </summary>
    Private Shared HWND_TOP As New IntPtr(0)

    Private Const SWP_SHOWWINDOW As Int32 = 64 ' &H40

    Public Declare Ansi Function GetUserName Lib "advapi32.dll" Alias "GetUserNameA" (ByVal lpBuffer As String, _
                     ByRef nSize As Integer) As Integer

    Private Shared ReadOnly mRandom As New Random()

    Public Shared ReadOnly Property ScreenX() As Integer
        Get
            Return GetSystemMetrics(SM_CXSCREEN)
        End Get
    End Property

    Public Shared ReadOnly Property ScreenY() As Integer
        Get
            Return GetSystemMetrics(SM_CYSCREEN)
        End Get
    End Property

    Public Shared Sub SetWinFullScreen(ByVal hwnd As IntPtr)
        ' Covers the primary screen from its top-left corner and makes the window visible.
        SetWindowPos(hwnd, HWND_TOP, 0, 0, ScreenX, ScreenY, SWP_SHOWWINDOW)
    End Sub

    Public Shared Function GetUserName() As String
        Dim lpBuff As String
        ' The API fills at most 50 characters including its terminating null; if no null is
        ' written, IndexOf gives -1 and Substring throws.
        lpBuff = New String(" "c, 50)
        GetUserName(lpBuff, 50)
        Return lpBuff.Substring(0, lpBuff.IndexOf(Chr(0)))
    End Function

    Public Shared Function WriteToRegistry(ByVal ParentKeyHive As RegistryHive, _
ByVal SubKeyName As String, _
ByVal ValueName As String, _
ByVal Value As Object) As Boolean

        Dim objParent As RegistryKey = Nothing
        Dim objSubkey As RegistryKey
        Try

            ' An unmatched hive leaves objParent Nothing, so the next call throws and the method
            ' returns False.
            Select Case ParentKeyHive
                Case RegistryHive.ClassesRoot
                    objParent = Registry.ClassesRoot
                Case RegistryHive.CurrentConfig
                    objParent = Registry.CurrentConfig
                Case RegistryHive.CurrentUser
                    objParent = Registry.CurrentUser
                Case RegistryHive.DynData
                    objParent = Registry.DynData
                Case RegistryHive.LocalMachine
                    objParent = Registry.LocalMachine
                Case RegistryHive.PerformanceData
                    objParent = Registry.PerformanceData
                Case RegistryHive.Users
                    objParent = Registry.Users
            End Select

            'open a subkey, writable, this is in the parent key.
            objSubkey = objParent.OpenSubKey(SubKeyName, True)
            ' A missing subkey is created, so writes to a new path still succeed.
            If objSubkey Is Nothing Then objSubkey = objParent.CreateSubKey(SubKeyName)
            'set Value
            objSubkey.SetValue(ValueName, Value)
            objSubkey.Close()

        Catch ex As Exception
            Return False
        End Try
        Return True

    End Function

    Public Shared Function RegValue(ByVal Key As String, ByVal ValueName As String) As String

        'Find value specified 
        Dim rkey As RegistryKey
        Dim ex As Object = Nothing
        Dim RetVal As String = Nothing
        'try current user, then local machine
        Try
            ' The current user hive is searched first; local machine is tried only when the key is
            ' absent there, not when the value is.
            rkey = Registry.CurrentUser.OpenSubKey(Key)
            If Not (rkey Is Nothing) Then
                RetVal = rkey.GetValue(ValueName)
            Else
                rkey = Registry.LocalMachine.OpenSubKey(Key)
                ' A key missing in both hives makes rkey Nothing, and the thrown error is caught,
                ' returning Nothing.
                RetVal = rkey.GetValue(ValueName)
            End If
        Catch e As Exception
            ex = e.Message
        Finally
            If ex = "" And RetVal = "" Then ex = "No value found for requested registry key"
        End Try
        Return RetVal

    End Function

    ''' <summary>
    ''' The upper bound is exclusive: RandomNumber(3, 10) swaps to min 3, max 10 and returns 3 to 9,
    ''' and equal bounds return that value.
    ''' </summary>
    Public Shared Function RandomNumber(ByVal MaxNumber As Integer, Optional ByVal MinNumber As Integer = 0) As Integer
        If MinNumber > MaxNumber Then
            Dim swap As Integer = MinNumber : MinNumber = MaxNumber : MaxNumber = swap
        End If
        ' Random is not thread-safe, so calls are serialized on the shared instance.
        SyncLock mRandom
            Return mRandom.Next(MinNumber, MaxNumber)
        End SyncLock
    End Function


End Class

End Namespace
