' Reads and lists registry data through the ANSI advapi32 functions. RegGetValue and RegEnumKey
' follow the same path. Each connects to a root key on the local or a named machine with
' RegConnectRegistry, then opens a subkey below it. It then reads one value through QueryValueEx
' or lists the subkey names, and closes both handles. Errors are trapped rather than raised. The
' xReg wrappers each forward to a single API call and leave handle closing to the caller.
Imports System
Imports System.Runtime.InteropServices

Public Class clsReg
#Region " Public Declarations "
    ''' <summary>
    ''' Predefined root keys, passed as the hKey argument of RegConnectRegistry and RegCreateKey.
    ''' </summary>
    Enum eHKEY_Area
        HKEY_CLASSES_ROOT = &H80000000
        HKEY_CURRENT_USER = &H80000001
        HKEY_LOCAL_MACHINE = &H80000002
    End Enum

    Private Declare Function RegOpenKey Lib "advapi32.dll" Alias "RegOpenKeyA" _
       (ByVal hKey As Integer, ByVal lpSubKey As String, ByRef phkResult As Integer) As Integer
    Private Declare Function RegCloseKey Lib "advapi32.dll" _
       (ByVal hKey As Integer) As Integer
    Private Declare Function RegEnumKey Lib "advapi32.dll" Alias "RegEnumKeyA" _
       (ByVal hKey As Integer, ByVal dwIndex As Integer, ByVal lpName As String, ByVal cbName As Integer) As Integer
    Private Declare Function RegEnumValue Lib "advapi32.dll" Alias "RegEnumValueA" _
      (ByVal hKey As Integer, ByVal dwIndex As Integer, ByVal lpValueName As String, ByRef lpcbValueName As Integer, _
      ByVal lpReserved As Integer, ByRef lpType As Integer, ByVal lpData As Integer, ByRef lpcbData As Integer) As Integer
    ''' <summary>
    ''' These aliases of RegQueryValueExA differ only in how lpData is marshalled: a String buffer,
    ''' a ByRef Integer, the first element of a Byte array, or a by-value 0 for a size-and-type
    ''' query.
    ''' </summary>
    Private Declare Function RegQueryValueExString Lib "advapi32.dll" Alias "RegQueryValueExA" _
      (ByVal hKey As Integer, ByVal lpValueName As String, _
      ByVal lpReserved As Integer, ByRef lpType As Integer, ByVal lpData As String, ByRef lpcbData As Integer) As Integer
    Private Declare Function RegQueryValueExLong Lib "advapi32.dll" Alias "RegQueryValueExA" _
      (ByVal hKey As Integer, ByVal lpValueName As String, ByVal lpReserved As Integer, _
      ByRef lpType As Integer, ByRef lpData As Integer, ByRef lpcbData As Integer) As Integer
    Private Declare Function RegQueryValueExByte Lib "advapi32" Alias "RegQueryValueExA" _
      (ByVal hKey As Integer, ByVal lpValueName As String, ByVal lpReserved As Integer, _
      ByRef lpType As Integer, ByRef szData As Byte, ByRef lpcbData As Integer) As Integer
    Private Declare Function RegQueryValueExNULL Lib "advapi32.dll" Alias "RegQueryValueExA" _
      (ByVal hKey As Integer, ByVal lpValueName As String, _
      ByVal lpReserved As Integer, ByRef lpType As Integer, ByVal lpData As Integer, ByRef lpcbData As Integer) As Integer
    Private Declare Function RegConnectRegistry Lib "advapi32.dll" Alias "RegConnectRegistryA" _
      (ByVal lpMachineName As String, ByVal hKey As Integer, ByRef phkResult As Integer) As Integer
    Private Declare Function RegCreateKey Lib "advapi32.dll" Alias "RegCreateKeyA" _
      (ByVal hKey As Integer, ByVal lpSubKey As String, ByRef phkResult As Integer) As Integer
    Private Declare Function RegSetValue Lib "advapi32.dll" Alias "RegSetValueA" _
      (ByVal hKey As Integer, ByVal lpSubKey As String, ByVal dwType As Integer, ByVal lpData As String, ByVal cbData As Integer) As Integer
    Private Declare Function RegSetValueExString Lib "advapi32.dll" Alias "RegSetValueExA" _
      (ByVal hKey As Integer, ByVal lpValueName As String, ByVal Reserved As Integer, ByVal dwType As Integer, ByVal lpData As String, ByVal cbData As Integer) As Integer
    Private Declare Function RegDeleteKey Lib "advapi32.dll" Alias "RegDeleteKeyA" _
      (ByVal hKey As Integer, ByVal lpSubKey As String) As Integer
    Private Declare Function RegDeleteValue Lib "advapi32.dll" Alias "RegDeleteValueA" _
      (ByVal hKey As Integer, ByVal lpValueName As String) As Integer

#End Region

#Region " Private Declarations "


    ''' <summary>
    ''' Reads in two passes. The first call passes no data buffer, so it only fills lType and the
    ''' byte count cch. The second call reads into a buffer of that size. Types other than string,
    ''' expand-string, binary and DWORD leave vValue unchanged.
    ''' </summary>
    Private Shared Function QueryValueEx(ByVal lHKey As Integer, ByVal szValueName As String, ByRef vValue As Object) As Integer
        Dim cch As Integer
        Dim lrc As Integer
        Dim lType As Integer
        Dim lValue As Integer
        Dim sValue As String
        Dim bValue() As Byte
        On Error GoTo QueryValueExError

        ' Determine the size and type of data to be read
        lrc = RegQueryValueExNULL(lHKey, szValueName, 0&, lType, 0, cch)
        Select Case lType
            Case 1, 2 'REG_SZ, REG_EXPAND_SZ
                sValue = Space(cch)
                lrc = RegQueryValueExString(lHKey, szValueName, 0&, lType, sValue, cch)
                If lrc = 0 Then
                    ' cch counts the terminating null, so that character is dropped. A value "abc"
                    ' reports cch = 4 and yields "abc".
                    vValue = Left$(sValue, cch - 1)
                Else
                    vValue = String.Empty
                End If
            Case 3 'REG_BINARY
                ' An upper bound of cch - 1 gives exactly cch bytes, written from the element
                ' passed by reference.
                ReDim bValue(cch - 1)
                lrc = RegQueryValueExByte(lHKey, szValueName, 0&, lType, bValue(0), cch)
                vValue = bValue
            Case 4 'REG_DWORD
                ' vValue is set only on success. On failure the caller's value stays as it was.
                lrc = RegQueryValueExLong(lHKey, szValueName, 0&, lType, lValue, cch)
                If lrc = 0 Then
                    vValue = lValue
                End If
            Case Else
                'all other data types not supported
                lrc = -1
        End Select

        Exit Function

QueryValueExError:

    End Function

#End Region

#Region "Public Member Functions"
    ''' <summary>
    ''' Returns the value named SubItemKey as a String, Byte array or Integer. It returns "" when
    ''' connecting or opening the key fails, and Nothing when the value type is unsupported.
    ''' </summary>
    Public Shared Function RegGetValue(ByVal iHKEYArea As eHKEY_Area, ByVal ItemKey As String, ByVal SubItemKey As String, Optional ByVal sComputer As String = "") As Object

        Dim lResult As Integer, lHKey As Integer, lHKey1 As Integer
        Dim sBuf As Object = ""
        Dim sValue As Object

        On Error GoTo sError

        sValue = Nothing

        Dim sComputerKey As String
        ' A machine name gets the \\ prefix, so "SRV" becomes "\\SRV".
        If sComputer <> "" Then
            sComputerKey = "\\" + sComputer
            lResult = RegConnectRegistry(sComputerKey, iHKEYArea, lHKey1)
            If lResult <> 0 Then Return sBuf
        Else
            sComputerKey = ""
            lResult = RegConnectRegistry(sComputerKey, iHKEYArea, lHKey1)
            If lResult <> 0 Then Return sBuf
        End If

        lResult = RegOpenKey(lHKey1, ItemKey, lHKey)

        If lResult = 0 Then
            QueryValueEx(lHKey, SubItemKey, sValue)
            sBuf = sValue
            lResult = RegCloseKey(lHKey)
        End If
        lResult = RegCloseKey(lHKey1)
        Return sBuf
sError:
        Return sBuf
    End Function

    ''' <summary>
    ''' Returns the names of the direct subkeys of ItemKey. The preset return value makes every Exit
    ''' Function return an empty array.
    ''' </summary>
    Public Shared Function RegEnumKey(ByVal iHKEYArea As eHKEY_Area, ByVal ItemKey As String, Optional ByVal sComputer As String = "") As String()
        Dim lResult As Integer
        Dim lKeyIndex As Integer
        Dim lHKey As Integer
        Dim lBufLen As Integer
        Dim lHKey1 As Integer
        Dim sKeyName As String
        Dim aryTempRegKeys() As String

        On Error GoTo sError

        aryTempRegKeys = New String() {}
        RegEnumKey = aryTempRegKeys

        Dim sComputerKey As String
        If sComputer <> "" Then
            sComputerKey = "\\" & sComputer
            lResult = RegConnectRegistry(sComputerKey, iHKEYArea, lHKey1)
            If lResult <> 0 Then Exit Function
        Else
            sComputerKey = ""
            lResult = RegConnectRegistry(sComputerKey, iHKEYArea, lHKey1)
            If lResult <> 0 Then Exit Function
        End If

        lResult = RegOpenKey(lHKey1, ItemKey, lHKey)

        lKeyIndex = 0
        lBufLen = 4096
        ' If the open fails, only the root handle from RegConnectRegistry needs closing.
        If lResult <> 0 Then RegCloseKey(lHKey1) : Exit Function

        sKeyName = Space(lBufLen)
        ' By overload, this four-argument call binds to the advapi32 declaration, not to this
        ' function. The 4096-character buffer is reused for every index, and enumeration stops at
        ' the first nonzero result.
        While RegEnumKey(lHKey, lKeyIndex, sKeyName, lBufLen) = 0
            ' The array grows by one element per key, so its length equals the number of subkeys
            ' read.
            ReDim Preserve aryTempRegKeys(lKeyIndex)
            ' The Enumerated key may now be retrieved from the sKeyName buffer.
            aryTempRegKeys(lKeyIndex) = xTrim(sKeyName)
            lKeyIndex = lKeyIndex + 1
        End While

        RegCloseKey(lHKey)
        RegCloseKey(lHKey1)

        Return aryTempRegKeys

sError:
    End Function


    ''' <summary>
    ''' hKey is typed as eHKEY_Area, so only root keys can be passed. The handle returned in
    ''' phkResult is closed with xRegCloseKey.
    ''' </summary>
    Public Shared Function xRegCreateKey(ByVal iHKEYArea As eHKEY_Area, ByVal lpSubKey As String, ByRef phkResult As Integer) As Integer
        Return RegCreateKey(iHKEYArea, lpSubKey, phkResult)
    End Function
    Public Shared Function xRegSetValueExString(ByVal hKey As eHKEY_Area, ByVal lpValueName As String, ByVal Reserved As Int32, ByVal dwType As Int32, ByVal lpData As String, ByVal cbData As Int32) As Integer
        Return RegSetValueExString(hKey, lpValueName, Reserved, dwType, lpData, cbData)
    End Function

    Public Shared Function xRegCloseKey(ByVal hKey As Int32) As Integer
        Return RegCloseKey(hKey)
    End Function
    Public Shared Function xRegOpenKey(ByVal hKey As Integer, ByVal lpSubKey As String, ByRef phkResult As Integer) As Integer
        Return RegOpenKey(hKey, lpSubKey, phkResult)
    End Function

    Public Shared Function xRegDeleteKey(ByVal hKey As Integer, ByVal lpSubKey As String) As Integer
        Return RegDeleteKey(hKey, lpSubKey)
    End Function

    Public Shared Function xRegDeleteValue(ByVal hKey As Int32, ByVal lpValueName As String) As Integer
        Return RegDeleteValue(hKey, lpValueName)
    End Function

#End Region
    ''' <summary>
    ''' InStr gives the 1-based position of the first null. So "ab" followed by a null and padding
    ''' gives 3 and returns "ab". A string with no null comes back unchanged.
    ''' </summary>
    Public Shared Function xTrim(ByVal str As String) As String
        Dim l As Long
        l = InStr(1, str, Chr(0))
        If l Then
            Return Left(str, l - 1)
        Else
            Return str
        End If
    End Function

End Class
