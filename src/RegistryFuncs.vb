' Reads a string value from a key under HKEY_LOCAL_MACHINE\Software, choosing the registry view by
' the process bitness and the requested application bitness. A 32-bit process opens the Software
' path directly. A 64-bit process asked for 32-bit data first queries through the native API with
' the 32-bit view flag, then tries the Wow6432Node path, and finally falls back to the plain
' Software path. Nothing is returned when no key opens.
Option Compare Text
Option Explicit On
Imports Microsoft.Win32

#Region "RegistryFuncs Module"

Public Class RegistryFuncs

    Declare Function RegCloseKey Lib "advapi32" Alias "RegCloseKey" (ByVal hKey As Long) As Long

    Declare Function RegOpenKeyEx Lib "advapi32.dll" Alias _
        "RegOpenKeyExA" (ByVal hKey As Long, ByVal lpSubKey As String, _
        ByVal ulOptions As Long, ByVal samDesired As Long, _
        ByRef phkResult As Long) As Long

    Declare Function RegQueryValueEx Lib "advapi32.dll" Alias _
        "RegQueryValueExA" (ByVal hKey As Long, _
        ByVal lpValueName As String, ByVal lpReserved As Long, _
        ByVal lpType As Long, ByRef lpData As String, _
        ByRef lpcbData As Long) As Long

    Public Shared Function ReadSoftwareKeyValue(ByVal pSubKey As String, ByVal pValuename As String, Optional ByVal acadBits As Integer = 64) As String
        Dim tmpRegKey As RegistryKey = Nothing
        Dim ret As String = Nothing
        Dim hKey As Long

        If IntPtr.Size = 4 Then
            tmpRegKey = Registry.LocalMachine.OpenSubKey("Software\\" & pSubKey, False)
            If Not tmpRegKey Is Nothing Then
                ret = CStr(tmpRegKey.GetValue(pValuename))
                tmpRegKey.Close()
                Return ret
            End If
        ElseIf IntPtr.Size = 8 Then
            If acadBits = 32 Then
                If tmpRegKey Is Nothing Then
                    Dim lpData As String
                    Dim lpcbData As Long

                    ' The value is copied into a 1024-character buffer filled with nulls, and its
                    ' size goes in lpcbData. For a stored value of "abc", InStr finds the first
                    ' null at position 4, and Left keeps 3 characters.
                    lpData = New String(Chr(0), 1024)
                    lpcbData = 1024

                    ' &H20219 is KEY_READ plus KEY_WOW64_32KEY.
                    If RegOpenKeyEx(RegistryHive.LocalMachine, "Software\\" & pSubKey, 0&, &H20219%, hKey) = 0 Then
                        If hKey Then
                            If RegQueryValueEx(hKey, pValuename, 0&, 0&, lpData, lpcbData) = 0 Then
                                ret = Microsoft.VisualBasic.Left$(lpData, InStr(lpData, Chr(0)) - 1)
                                RegCloseKey(hKey)
                                Return ret
                            End If
                        End If
                        ' This is reached when the key opened but the query failed, so the handle
                        ' is closed before falling through to the Wow6432Node path.
                        RegCloseKey(hKey)
                    End If
                End If

                If tmpRegKey Is Nothing Then
                    tmpRegKey = Registry.LocalMachine.OpenSubKey("Software\\Wow6432Node\\" & pSubKey, False)
                    If Not tmpRegKey Is Nothing Then
                        ret = CStr(tmpRegKey.GetValue(pValuename))
                        tmpRegKey.Close()
                        Return ret
                    End If
                End If
            End If
            ' This is also reached with the default acadBits of 64, so a 64-bit process then reads
            ' only the native Software key.
            If tmpRegKey Is Nothing Then
                tmpRegKey = Registry.LocalMachine.OpenSubKey("Software\\" & pSubKey, False)
                If Not tmpRegKey Is Nothing Then
                    ret = CStr(tmpRegKey.GetValue(pValuename))
                    tmpRegKey.Close()
                    Return ret
                End If
            End If
        End If
        Return Nothing
    End Function
End Class
#End Region
