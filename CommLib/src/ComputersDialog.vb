Imports System.Runtime.InteropServices
Imports System.Text

''' <summary>
''' Wraps the Windows shell's browse-for-folder dialog, rooted at the network, so a caller can pick
''' a computer or a path depending on BrowseFor. After GetComputers or ShowDialog returns OK, the
''' choice is read back through Selected.
''' </summary>
Public Class ComputersDialog

    ''' <summary>
    ''' CSIDL values for SHGetSpecialFolderLocation; RunDialog passes only CSIDL_NETWORK, so the
    ''' dialog tree always starts at the network.
    ''' </summary>
    Public Enum eSpecialFolder As Integer
        CSIDL_DESKTOP = &H0
        CSIDL_INTERNET = &H1
        CSIDL_PROGRAMS = &H2
        CSIDL_CONTROLS = &H3
        CSIDL_PRINTERS = &H4
        CSIDL_PERSONAL = &H5
        CSIDL_FAVORITES = &H6
        CSIDL_STARTUP = &H7
        CSIDL_RECENT = &H8
        CSIDL_SENDTO = &H9
        CSIDL_BITBUCKET = &HA
        CSIDL_STARTMENU = &HB
        CSIDL_DESKTOPDIRECTORY = &H10
        CSIDL_DRIVES = &H11
        CSIDL_NETWORK = &H12
        CSIDL_NETHOOD = &H13
        CSIDL_FONTS = &H14
        CSIDL_TEMPLATES = &H15
        CSIDL_COMMON_STARTMENU = &H16
        CSIDL_COMMON_PROGRAMS = &H17
        CSIDL_COMMON_STARTUP = &H18
        CSIDL_COMMON_DESKTOPDIRECTORY = &H19
        CSIDL_APPDATA = &H1A
        CSIDL_PRINTHOOD = &H1B
        CSIDL_ALTSTARTUP = &H1D
        CSIDL_COMMON_ALTSTARTUP = &H1E
        CSIDL_COMMON_FAVORITES = &H1F
        CSIDL_INTERNET_CACHE = &H20
        CSIDL_COOKIES = &H21
        CSIDL_HISTORY = &H22
    End Enum

    ''' <summary>
    ''' These values are copied unchanged into BROWSEINFO.ulFlags; RunDialog reads the result
    ''' differently only for Computers.
    ''' </summary>
    Public Enum BrowseForTypes As Integer
        Computers = &H1000
        Directories = &H1
        FilesAndDirectories = &H4000
        FileSystemAncestors = &H8
    End Enum

    ''' <summary>
    ''' The field order and types follow the shell's BROWSEINFO layout, because the structure is
    ''' passed ByRef to SHBrowseForFolder; reordering or retyping a field would misalign it.
    ''' </summary>
    Public Structure BROWSEINFO
        Public hWndOwner As System.IntPtr
        Public pIDLRoot As IntPtr
        Public pszDisplayName As String
        Public lpszTitle As String
        Public ulFlags As Integer
        Public lpfnCallback As IntPtr
        Public lParam As IntPtr
        Public iImage As Integer
    End Structure

    Private Const MAX_PATH As Integer = 260

    Private m_BrowseFor As BrowseForTypes = BrowseForTypes.Computers
    Private m_Title As String = "查找计算机"
    ''' <summary>
    ''' Keeps the last confirmed choice; a cancelled dialog leaves it as it was.
    ''' </summary>
    Private m_Selected As String = " "

    Public Declare Function CoTaskMemFree Lib "ole32" (ByVal hMem As IntPtr) As Integer
    Public Declare Function lstrcat Lib "kernel32" Alias "lstrcat " (ByVal lpString1 As String, ByVal lpString2 As String) As IntPtr
    Public Declare Function SHBrowseForFolder Lib "shell32" (ByRef lpbi As BROWSEINFO) As IntPtr
    Public Declare Function SHGetPathFromIDList Lib "shell32" (ByVal pidList As IntPtr, ByVal lpBuffer As StringBuilder) As Integer
    Public Declare Function SHGetSpecialFolderLocation Lib "shell32" (ByVal hwndOwner As IntPtr, ByVal nFolder As IntPtr, ByRef ppidl As IntPtr) As Integer

    ''' <summary>
    ''' Roots the dialog at the network, shows it modally and returns True only when the user
    ''' confirms. Computers mode returns the display name, and any other mode converts the returned
    ''' item ID list into a file-system path.
    ''' </summary>
    Private Function RunDialog(ByVal hWndOwner As IntPtr) As Boolean
        Dim bi As New BROWSEINFO
        Dim MemHandle As GCHandle = GCHandle.Alloc(Title, GCHandleType.Pinned)

        bi.hWndOwner = hWndOwner
        bi.lpszTitle = Title
        bi.ulFlags = BrowseFor
        bi.lpfnCallback = IntPtr.Zero

        ' The display-name buffer is pre-sized to MAX_PATH characters so the shell has room to
        ' write the chosen item's name.
        Dim sb As New StringBuilder(MAX_PATH)
        sb.Length = MAX_PATH
        bi.pszDisplayName = sb.ToString

        ' The ID list written into pIDLRoot belongs to the caller, so it is freed with
        ' CoTaskMemFree once the dialog has closed.
        SHGetSpecialFolderLocation(hWndOwner, eSpecialFolder.CSIDL_NETWORK, bi.pIDLRoot)

        ' Returns a zero pointer when the user cancels; otherwise it returns an ID list that must
        ' be freed after use.
        Dim id As IntPtr = SHBrowseForFolder(bi)
        MemHandle.Free()
        CoTaskMemFree(bi.pIDLRoot)

        If (id.ToInt64 <> 0) Then
            If BrowseFor = BrowseForTypes.Computers Then
                ' A computer has no file-system path, so its display name is used instead of
                ' calling SHGetPathFromIDList.
                m_Selected = bi.pszDisplayName.Trim
            Else
                Dim buffer As New StringBuilder(MAX_PATH)
                SHGetPathFromIDList(id, buffer)
                m_Selected = buffer.ToString
            End If
            ' The returned ID list is freed only on this branch, because a cancel yields no list.
            CoTaskMemFree(id)
        Else
            Return False
        End If

        Return True

    End Function

    ''' <summary>
    ''' Forces Computers mode and the default title on every call, so any BrowseFor or Title set
    ''' beforehand is overwritten. A Nothing owner passes a zero handle, which gives an unowned
    ''' dialog.
    ''' </summary>
    Public Function GetComputers(ByVal owner As System.Windows.Forms.IWin32Window) As System.Windows.Forms.DialogResult
        Dim retval As Boolean
        Dim hWndOwner As IntPtr

        If Not (owner Is Nothing) Then
            hWndOwner = owner.Handle
        Else
            hWndOwner = IntPtr.Zero
        End If

        BrowseFor = BrowseForTypes.Computers
        Title = "查找计算机"
        retval = RunDialog(hWndOwner)

        If retval = True Then
            Return System.Windows.Forms.DialogResult.OK
        Else
            Return System.Windows.Forms.DialogResult.Cancel
        End If

    End Function

    Private Function ShowDialog() As System.Windows.Forms.DialogResult
        ShowDialog = ShowDialog(Nothing)
    End Function

    ''' <summary>
    ''' Unlike GetComputers, this uses whatever BrowseFor and Title are currently set.
    ''' </summary>
    Private Function ShowDialog(ByVal owner As System.Windows.Forms.IWin32Window) As System.Windows.Forms.DialogResult
        Dim retval As Boolean
        Dim hWndOwner As IntPtr

        If Not (owner Is Nothing) Then
            hWndOwner = owner.Handle
        Else
            hWndOwner = IntPtr.Zero
        End If

        retval = RunDialog(hWndOwner)

        If retval = True Then
            Return System.Windows.Forms.DialogResult.OK
        Else
            Return System.Windows.Forms.DialogResult.Cancel
        End If

    End Function

    Public Property Title() As String
        Get
            Return m_Title
        End Get
        Set(ByVal Value As String)
            If Value Is System.DBNull.Value Then
                Throw New ArgumentNullException
            Else
                m_Title = Value
            End If
        End Set
    End Property

    Public ReadOnly Property Selected() As String
        Get
            Return m_Selected
        End Get
    End Property

    Public Property BrowseFor() As BrowseForTypes
        Get
            Return m_BrowseFor
        End Get
        Set(ByVal Value As BrowseForTypes)
            m_BrowseFor = Value
        End Set
    End Property

End Class
