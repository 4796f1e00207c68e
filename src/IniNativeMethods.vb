' Declares kernel32 entry points for reading and writing values in INI files.
' GetPrivateProfileString copies at most nSize characters into the caller's StringBuilder and
' returns the count copied.
Imports System.Text
Imports System.Runtime.InteropServices

Friend NotInheritable Class IniNativeMethods
    ''' <summary>
    ''' SetLastError lets callers read the Win32 error through Marshal.GetLastWin32Error after a
    ''' failed call.
    ''' </summary>
    <DllImport("kernel32.dll", EntryPoint:="GetPrivateProfileString", SetLastError:=True)>
    Public Shared Function GetPrivateProfileString(ByVal lpApplicationName As String, ByVal lpKeyName _
    As String, ByVal lpDefault As String, ByVal lpReturnedString As StringBuilder, ByVal _
    nSize As Integer, ByVal lpFileName As String) As Integer
    End Function

    <DllImport("kernel32.dll", EntryPoint:="WritePrivateProfileString", SetLastError:=True)>
    Public Shared Function WritePrivateProfileString(ByVal lpApplicationName As String,
                                      ByVal lpKeyName As String,
                                      ByVal lpString As String,
                                      ByVal lpFileName As String) As Boolean
    End Function

End Class
