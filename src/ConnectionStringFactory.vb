Imports System.Text

Friend NotInheritable Class ConnectionStringFactory
    Private Const Capacity As Integer = 1024

    ''' <summary>
    ''' Returns the value of sKey in [sSection] of the INI file sFile, or sDefault when the file,
    ''' the section or the key is missing.
    ''' </summary>
    Public Shared Function ReadIniValue(ByVal sFile As String, ByVal sSection As String, ByVal sKey As String, ByVal sDefault As String) As String
        Dim sbValue As New StringBuilder(Capacity)
        Dim iCount As Integer = IniNativeMethods.GetPrivateProfileString(sSection, sKey, sDefault, sbValue, Capacity, sFile)

        Return Left(sbValue.ToString, iCount)
    End Function

End Class
