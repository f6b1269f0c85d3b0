''' <summary>
''' Opens a key disk device through a native library with a password computed from the current
''' clock, sets its protection mode, then closes it. OnSetProtect is the public entry: it gets a
''' handle from KeyDiskHandler, reads the library version and passes both with the requested mode to
''' the protect call, reporting failure as False plus text in sErr.
''' </summary>
Public Class ClsDiskOption1
    Private Declare Auto Function KEYDISK_Open Lib "KeydiskLib.dll" (ByVal Psword As Integer) As IntPtr
    Private Declare Auto Function KEYDISK_Read Lib "KeydiskLib.dll" (ByVal hHandler As IntPtr, ByVal buffer() As Byte) As Boolean
    Private Declare Auto Function KEYDISK_Write Lib "KeydiskLib.dll" (ByVal hHandler As IntPtr, ByVal buffer() As Byte) As Boolean
    Private Declare Auto Sub KEYDISK_Close Lib "KeydiskLib.dll" (ByVal hHandler As IntPtr)
    Private Declare Auto Function KEYDISK_VER Lib "KeydiskLib.dll" () As Integer
    Private Declare Auto Function KEYDISK_StopDevice Lib "KeydiskLib.dll" (ByVal hHandler As IntPtr) As Boolean
    Private Declare Function KEYDISK_wProtect Lib "KeydiskLib.dll" Alias "KEYDISK_wProtect" (ByVal handle As IntPtr, ByVal ptn As Integer, ByVal iVer As Integer, ByVal wProtect As Boolean) As Boolean
    Private Declare Auto Function KEYDISK_SecondDrive Lib "KeydiskLib.dll" (ByVal hHandler As IntPtr) As Byte
    Private iKey As Integer = 0


    ''' <summary>
    ''' Makes up to 101 open attempts, computing a fresh password each time and yielding to the
    ''' message loop between tries; it returns a zero handle if every attempt fails or an error is
    ''' raised.
    ''' </summary>
    Private Shared Function KeyDiskHandler() As IntPtr
        On Error GoTo L0
        Dim Handler As IntPtr = Nothing
        Dim i As Integer = 0
        Do
            Handler = KEYDISK_Open(OnGetkey())
            If Handler <> Nothing Then
                Exit Do
            End If
            Application.DoEvents()
            i = i + 1
        Loop While (i <= 100)
        Return Handler
L0:
        Return Handler
    End Function
    '获取动态口令
    Private Shared Function OnGetkey() As Integer
        ' Packs second, minute and year into one number and hour, month and day into another, then
        ' XORs both with a fixed constant; hour 13, month 4, day 9 give 130409.
        Dim Tnow As DateTime = Now
        Dim iyear As Integer = Tnow.Year
        Dim imonth As Integer = Tnow.Month
        Dim iday As Integer = Tnow.Day
        Dim ihour As Integer = Tnow.Hour
        Dim iminute As Integer = Tnow.Minute
        Dim isecond As Integer = Tnow.Second
        Dim dwconst As Integer = 30116837
        Dim dwyyyymmdd As Integer
        Dim dwHHmiss As Integer
        Dim dwresult As Integer

        dwyyyymmdd = ((isecond * 1000000) + (iminute * 10000) + (iyear))
        dwHHmiss = ((ihour * 10000) + (imonth * 100) + (iday))

        dwresult = (dwconst Xor (dwyyyymmdd Xor dwHHmiss))
        Return dwresult
    End Function


    '设置保护
    Public Shared Function OnSetProtect(ByVal iProtect As Integer, ByRef sErr As String) As Boolean
        ' Returns True only when the protect call succeeds.
        Dim bRtn As Boolean = False
        On Error GoTo L1
        Dim handle As IntPtr
        Dim ver As Integer
        Dim bUpgrade As Boolean = False
        handle = KeyDiskHandler()
        ver = KEYDISK_VER()
        bRtn = KEYDISK_wProtect(handle, iProtect, ver, False)
        If Not bRtn Then
            sErr = "升级失败 ！ "
        Else
            bUpgrade = True
        End If
L0:
        ' The handle is closed on every path, and errors from closing are ignored.
        On Error Resume Next
        KEYDISK_Close(handle)
        Return bUpgrade
L1:     sErr = Err.Description
        GoTo L0
    End Function


End Class
