' Wraps Win32 and registry access: screen size queries, full-screen window placement, the
' logged-on user name, registry writes and reads, and a bounded random integer. The screen size
' properties feed SetWinFullScreen, which sizes a window to the primary display. Registry writes
' go to any chosen hive and create the subkey if needed. Reads look in the current user hive first
' and fall back to local machine.
Imports System.Runtime.InteropServices

Namespace Common
Public Class systemFunctions

    '+++ Declarations Start
    Private Const SM_CXSCREEN As Integer = 0
    Private Const SM_CYSCREEN As Integer = 1
    Private Const SWP_SHOWWINDOW As Integer = 64

    ''' <summary>
    ''' Index 0 gives the primary screen width and index 1 gives its height, in pixels.
    ''' </summary>
    <DllImport("user32.dll", EntryPoint:="GetSystemMetrics")> _
    Public Shared Function GetSystemMetrics(ByVal which As Integer) As Integer
    End Function

    <DllImport("user32.dll", EntryPoint:="SetWindowPos")> _
    Public Shared Sub SetWindowPos(ByVal hwnd As IntPtr, ByVal hwndInsertAfter As IntPtr, ByVal X As Integer, ByVal Y As Integer, ByVal width As Integer, ByVal height As Integer, ByVal flags As UInteger)
    End Sub

    Public Declare Function GetUserName Lib "advapi32.dll" Alias "GetUserNameA" (ByVal lpBuffer As String, ByRef nSize As Integer) As Integer

    ''' <summary>
    ''' A zero handle places the window at the top of the Z order.
    ''' </summary>
    Private Shared HWND_TOP As IntPtr = IntPtr.Zero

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

    Public Shared Sub SetWinFullScreen( _
    ByVal hwnd As System.IntPtr)
        ' The flag also shows the window; on a 1920x1080 display the window becomes 1920x1080 at
        ' the origin.
        SetWindowPos(hwnd, HWND_TOP, 0, 0, ScreenX, ScreenY, SWP_SHOWWINDOW)
    End Sub


    Public Shared Function GetUserName() As String
        ' The API fills this 50-character buffer with the name and a null terminator; only the
        ' text before the null is returned.
        Dim UserName As String = New String(" "c, 50)
        Dim Length As Integer = 50
        GetUserName(UserName, Length)
        Return UserName.Substring(0, UserName.IndexOf(ControlChars.NullChar))
    End Function

    Public Shared Function WriteToRegistry(ByVal ParentKeyHive As Microsoft.Win32.RegistryHive, ByVal SubKeyName As String, ByVal ValueName As String, ByVal Value As Object) As Boolean
        Dim rkey As Microsoft.Win32.RegistryKey = Nothing
        Try
            Select Case ParentKeyHive
                Case Microsoft.Win32.RegistryHive.ClassesRoot
                    rkey = Microsoft.Win32.Registry.ClassesRoot
                Case Microsoft.Win32.RegistryHive.CurrentConfig
                    rkey = Microsoft.Win32.Registry.CurrentConfig
                Case Microsoft.Win32.RegistryHive.CurrentUser
                    rkey = Microsoft.Win32.Registry.CurrentUser
                Case Microsoft.Win32.RegistryHive.DynData
                    rkey = Microsoft.Win32.Registry.DynData
                Case Microsoft.Win32.RegistryHive.LocalMachine
                    rkey = Microsoft.Win32.Registry.LocalMachine
                Case Microsoft.Win32.RegistryHive.PerformanceData
                    rkey = Microsoft.Win32.Registry.PerformanceData
                Case Microsoft.Win32.RegistryHive.Users
                    rkey = Microsoft.Win32.Registry.Users
            End Select

            ' The subkey is opened writable, and a missing one is created so SetValue always has a
            ' target.
            Dim skey As Microsoft.Win32.RegistryKey = rkey.OpenSubKey(SubKeyName, True)
            If skey Is Nothing Then
                skey = rkey.CreateSubKey(SubKeyName)
            End If

            skey.SetValue(ValueName, Value)
            skey.Close()
            Return True
        Catch ex As Exception
            ' Any failure yields False, including a hive not matched above, which leaves rkey
            ' Nothing.
            Return False
        End Try
    End Function

    Public Shared Function RegValue(ByVal Key As String, ByVal ValueName As String) As String
        Dim rkey As Microsoft.Win32.RegistryKey = Nothing
        Dim Err As Object = Nothing
        Dim skey As Microsoft.Win32.RegistryKey
        Dim Value As String = Nothing

        Try
            rkey = Microsoft.Win32.Registry.CurrentUser
            skey = rkey.OpenSubKey(Key)

            If Not skey Is Nothing Then
                Value = CType(skey.GetValue(ValueName), String)
                ' Exit Try skips the LocalMachine lookup whenever the CurrentUser key exists, even
                ' if the value is absent there.
                Exit Try
            End If
            ' If LocalMachine also lacks the key, skey is Nothing and the exception is caught, so
            ' Nothing is returned.
            rkey = Microsoft.Win32.Registry.LocalMachine
            skey = rkey.OpenSubKey(Key)
            Value = CType(skey.GetValue(ValueName), String)
        Catch ex As Exception
            Err = ex.Message
        Finally
            If Err = "" And Value = "" Then
                Err = "No value found for requested registry key"
            End If
        End Try

        Return Value

    End Function

    '+++ Random Number Generator
    Public Shared Function RandomNumber(ByVal MaxNumber As Integer, Optional ByVal MinNumber As Integer = 0) As Integer
        ' Static keeps one Random for all calls, so successive calls continue one sequence instead
        ' of reseeding.
        Static rgen As New Random()
        ' by default, MinNumber=0
        'assuming Max is non-inclusive...
        Dim tempNum As Integer
        ' if user reverses the Min and Max, then we will still do it right
        If MinNumber > MaxNumber Then
            tempNum = MinNumber
            MinNumber = MaxNumber
            MaxNumber = tempNum
        End If
        ' The upper bound is exclusive: RandomNumber(10) gives 0 to 9, RandomNumber(1, 5) and
        ' RandomNumber(5, 1) both give 1 to 4, and equal bounds return that value.
        Return rgen.Next(MinNumber, MaxNumber)
    End Function

End Class
End Namespace
