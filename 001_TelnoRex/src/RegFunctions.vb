' Wraps ANSI Win32 registry and shell calls and provides helpers that locate an installed CAD
' application's files. SetRegValue and GetRegValue each open a key under a predefined root, do one
' string write or read, and close the key handle afterwards. InstallationPath reads the install
' location from an uninstall registry entry through the managed registry API. InstallPath instead
' resolves a COM class's CLSID and then the CodeBase of its in-process server through GetRegValue.
' The public key and folder strings hold English and Italian variants of the application's
' registry and support paths.
Imports System.Runtime.InteropServices
Module RegFunctions
    ''' <summary>
    ''' Win32 predefined root handles written as signed 32-bit values, matching the Integer hKey
    ''' parameters of the ANSI read declarations; a handle parameter takes them sign-extended.
    ''' </summary>
    Public Const HKEY_CLASSES_ROOT As Integer = -2147483648
    Public Const HKEY_CURRENT_USER As Integer = -2147483647
    Public Const HKEY_LOCAL_MACHINE As Integer = -2147483646
    Public Const HKEY_USERS As Integer = -2147483645
    Public Const KEY_QUERY_VALUE As Short = 1
    Public Const KEY_SET_VALUE As Short = 2
    Public Const KEY_CREATE_SUB_KEY As Short = 4
    ''' <summary>
    ''' 63 sets every bit from 1 to 32, so it includes the query (1), set (2) and create-subkey (4)
    ''' rights above.
    ''' </summary>
    Public Const KEY_ALL_ACCESS As Short = 63
    Public Const REG_SZ As Short = 1
    Public Const ERROR_SUCCESS As Short = 0
    Public Const REG_OPTION_NON_VOLATILE As Short = 0
    Public Const CREATE_NEW As Short = 1
    Public Const OPEN_EXISTING As Short = 3
    Public Const IsEnglishHotfix As Boolean = True

    Public Declare Function ShellExecute Lib "shell32.dll" Alias "ShellExecuteA" (ByVal hWnd As Integer, ByVal lpOperation As String, ByVal lpFile As String, ByVal lpParameters As String, ByVal lpDirectory As String, ByVal nShowCmd As Integer) As Integer

    Public Const SW_SHOW As Short = 5
    Public Const SW_SHOWNORMAL As Short = 1

    Public Declare Function FindExecutable Lib "shell32.dll" Alias "FindExecutableA" (ByVal lpFile As String, ByVal lpDirectory As String, ByVal lpResult As String) As Integer

    Public Declare Function RegSetValueEx Lib "advapi32" Alias "RegSetValueExA" (ByVal hKey As IntPtr, ByVal lpValueName As String, ByVal Reserved As Integer, ByVal dwType As Integer, ByVal szData As String, ByVal cbData As Integer) As Integer

    Public Declare Function RegCreateKeyEx Lib "advapi32.dll" Alias "RegCreateKeyExA" (ByVal hKey As IntPtr, ByVal lpSubKey As String, ByVal Reserved As Integer, ByVal lpClass As String,
        ByVal dwOptions As Integer, ByVal samDesired As Integer,
        ByRef lpSecurityAttributes As SECURITY_ATTRIBUTES, ByRef phkResult As IntPtr,
        ByRef lpdwDisposition As Integer) As Integer

    Public Declare Function RegCloseKey Lib "advapi32" Alias "RegCloseKey" (ByVal hKey As IntPtr) As Integer

    Public Declare Function RegOpenKeyEx Lib "advapi32" Alias "RegOpenKeyExA" (ByVal hKey As Integer, ByVal lpSubKey As String, ByVal ulOptions As Integer, ByVal samDesired As Integer, ByRef phkResult As Integer) As Integer

    Public Declare Function RegQueryValueEx Lib "advapi32" Alias "RegQueryValueExA" (ByVal hKey As Integer, ByVal lpValueName As String, ByVal lpReserved As Integer, ByRef lpType As Integer, ByVal szData As String, ByRef lpcbData As Integer) As Integer

    Public Structure SECURITY_ATTRIBUTES
        Public nLength As Integer
        Public lpSecurityDescriptor As IntPtr
        Public bInheritHandle As Boolean
    End Structure
    Public Sub SetRegValue(ByRef hKey As Integer, ByRef lpszSubKey As String, ByVal sName As String, ByVal sValue As String)
        Dim ret As Integer
        Dim lpdwDisposition As Integer
        Dim hNewKey As IntPtr
        Dim SA As SECURITY_ATTRIBUTES
        ' Creates the subkey when it is absent or opens it when present, and asks for full access
        ' so the write below is permitted.
        RegCreateKeyEx(hKey, lpszSubKey, 0, "", 0, KEY_ALL_ACCESS, SA, hNewKey, lpdwDisposition)
        ' cbData counts the terminating null that the ANSI call adds, so "abc" is written with
        ' cbData 4.
        ret = RegSetValueEx(hNewKey, sName, 0, REG_SZ, sValue, Len(sValue) + 1)
        RegCloseKey(hNewKey)
    End Sub
    Public Function GetRegValue(ByRef hKey As Integer, ByRef lpszSubKey As String, ByRef szKeyName As String) As Object
        On Error GoTo Error_Handler
        Dim sTmpVal As String
        Dim lValueLen As Integer
        Dim hKeyList As Integer
        Dim lRet As Integer
        Dim lTmpVal As Integer
        ' The 255-space buffer bounds the value read; lValueLen goes in as the buffer's capacity
        ' and comes back as the byte count written, including the terminating null.
        sTmpVal = Space(255)
        lValueLen = Len(sTmpVal)
        lRet = RegOpenKeyEx(hKey, lpszSubKey, 0, KEY_QUERY_VALUE, hKeyList)
        lRet = RegQueryValueEx(hKeyList, szKeyName, 0, REG_SZ, sTmpVal, lValueLen)
        RegCloseKey(hKeyList)
        ' Only the query's status decides the result; Left$ drops the trailing null, so "abc"
        ' comes back with lValueLen 4 and Left$ keeps 3 characters.
        If lRet = ERROR_SUCCESS Then GetRegValue = Left$(sTmpVal, lValueLen - 1) Else GetRegValue = ""
        Exit Function
Error_Handler:
        ' Any runtime error shows a message box and yields an empty string, so callers see the
        ' same result as for a missing value.
        MsgBox("ERROR #" & Str(Err.Number) & " : " & ErrorToString() & vbCr & "Please exit and try again.")
        GetRegValue = ""
    End Function

    ''' <summary>
    ''' Registry subkeys and support folders are paired as English and Italian variants for callers
    ''' to choose between.
    ''' </summary>
    Public keyAdrs_EN As String = "Software\VEST\HyDraw\R2026\HyDraw-9101:409\HyDrawVariable" 'English adrress registry key
    Public keyAdrs_IT As String = "Software\VEST\HyDraw\R2026\HyDraw-9101:410\HyDrawVariable" 'Italian adrress registry key
    Public vaultAdrs_EN As String = "SOFTWARE\VEST\HyDraw\R2026\HyDraw-9101:409\Applications" 'English vault address for HyDraw CAD
    Public vaultAdrs_IT As String = "Software\VEST\HyDraw\R2026\HyDraw-9101:410\Applications" 'Italian vault address for HyDraw CAD
    Public SupportAdrs_EN As String = "\VEST\HyDraw CAD 2026\R2026\enu\Support\"
    Public SupportAdrs_IT As String = "\VEST\HyDraw CAD 2026\R2026\ita\Support\"
    Public EnglishInstallationpath As String = "HKEY_LOCAL_MACHINE\SOFTWARE\Microsoft\Windows\CurrentVersion\Uninstall\{DF9C639D-B1BD-48BC-8997-5F9891BE9A76}"
    Public ItalianInstallationpath As String = "HKEY_LOCAL_MACHINE\SOFTWARE\Microsoft\Windows\CurrentVersion\Uninstall\{DF9C639D-B1BD-48BC-8997-5F9891BE9A76}"
    Public LangaugeFormRegistry As String = ""

    ReadOnly Property is64BitProcess As Boolean
        Get
            ' IntPtr is 8 bytes in a 64-bit process and 4 in a 32-bit one, giving 64 or 32 bits
            ' here.
            Dim pt As Integer = Marshal.SizeOf(GetType(IntPtr)) * 8
            If pt = 64 Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property

    ReadOnly Property InstallationPath As String
        Get
            Dim InstallPath As String = ""
            Try
                ' GetValue returns the "" default when the value is missing and Nothing when the
                ' key is missing; IsNullOrWhiteSpace covers both cases before the second path is
                ' tried.
                InstallPath = My.Computer.Registry.GetValue(EnglishInstallationpath, "InstallLocation", "")
                If String.IsNullOrWhiteSpace(InstallPath) Then
                    InstallPath = My.Computer.Registry.GetValue(ItalianInstallationpath, "InstallLocation", "")
                End If
            Catch ex As Exception
            End Try
            ' Exceptions are swallowed above, so callers get String.Empty rather than Nothing or
            ' whitespace whenever no location was read.
            If String.IsNullOrWhiteSpace(InstallPath) Then Return String.Empty Else Return InstallPath
        End Get
    End Property

    ReadOnly Property InstallPath As String
        Get
            Dim HKCR = HKEY_CLASSES_ROOT
            Dim strUser As String
            Dim strCLSID_Key As String = "HyDrawCAD2026_LicenseCheck.CLicenseCheck\CLSID"

            Dim strCLSID_Value As String

            Dim strPath As String
            ' The empty value name reads the key's default value, which holds the class's CLSID
            ' string.
            strCLSID_Value = GetRegValue(HKCR, strCLSID_Key, "")
            If strCLSID_Value <> "" Then
                strUser = "CLSID\" & strCLSID_Value & "\InprocServer32"
                strPath = GetRegValue(HKCR, strUser, "CodeBase")
                ' Each fallback runs only while no CodeBase has been found, trying the Wow6432Node
                ' copy and then its versioned subkey.
                If strPath Is String.Empty Then
                    strUser = "Wow6432Node\CLSID\" & strCLSID_Value & "\InprocServer32"
                    strPath = GetRegValue(HKCR, strUser, "CodeBase")
                End If
                If strPath Is String.Empty Then
                    strUser = "Wow6432Node\CLSID\" & strCLSID_Value & "\InprocServer32\8.0.0.0"
                    strPath = GetRegValue(HKCR, strUser, "CodeBase")
                End If
            End If
            ' When no CLSID is found, strPath is never assigned, so Nothing is returned.
            Return strPath
        End Get
    End Property
End Module
