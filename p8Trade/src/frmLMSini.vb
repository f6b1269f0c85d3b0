' Reads an accounting data set's fixed-length binary files and exports accounts, opening balances
' and vouchers as tab-separated text for the conversion framework in the base form. Loading an
' account list (OnLoadAcctFile or OnLoadDataFile) fills a tree whose account nodes are tagged with
' DataRows. Selecting a node sets vAcct, and OnLoadYear and OnLoadPeriod then derive the year
' range and m_Path, the year folder whose CW subfolder holds the data files. OnTranProc walks the
' checked nodes, sets vAcct, m_Path and sCompanyName for each and hands off to the base batch
' call, while OnMyTranProc runs the export steps in a fixed order and stops at the first one that
' fails. Binary records are mapped by copying each buffer into unmanaged memory and marshaling it
' into the Book, Vou or Bal structure, whose byte-array sizes add up to the record length read.
Imports CommLib.clsMenu
Imports CommLib.clsComm
Imports CommLib.ModPub
Imports CommLib.clsFormExpand
Imports CommLib.clsExportTran
Imports CommLib.clsReg
Imports CommLib.clsFile
Imports SysProg
Imports System.IO
Imports System.Text
Imports System.Runtime.InteropServices
Imports p8Form
Imports CommLib

Public Class frmLMSini
    ''' <summary>
    ''' Form settings handed to the base form in OnP8Start. They are read again later for the
    ''' database type, collect style, start year and progress object.
    ''' </summary>
    Private mFormInfo As New p8Form.clsForm
    ''' <summary>
    ''' Path of the file or folder the user picked. OnTranProc overwrites it with column 2 of each
    ''' checked account row, and OnTranTableProc passes it to the base as the only database name.
    ''' </summary>
    Private m_sFile As String = ""

    ''' <summary>
    ''' Current account row, with columns fZTH, fZTJC, fMC, fPath and fYear at indices 0 to 4.
    ''' OnLoadYear, OnLoadPeriod and OnTranProc read its path and year, so it must be set before
    ''' they run.
    ''' </summary>
    Private vAcct As DataRow
    Private iMaxProjectCount As Integer
    ''' <summary>
    ''' Progress and cancellation object created in OnTranProc. The export steps advance it and
    ''' check xStoped.
    ''' </summary>
    Private pAvi As CommLib.clsProgress

    Private lPeriodCount As Integer
    Private lDays As Integer
    '当前导出的年度
    Private CurYear As Integer = iCurYear
    '当前导出的开始会计期间
    Private BegPeriod As Integer = iBegPeriod
    '当前导出的结束会计期间
    Private EndPeriod As Integer = iEndPeriod

    ''' <summary>
    ''' Starts as DBase III and is replaced with mFormInfo.eDataBaseType each time OnLoadTree runs.
    ''' </summary>
    Private m_DataBaseType As CommLib.DBExpand.eDataBaseType = CommLib.DBExpand.eDataBaseType.eDB_DBaseIII
    '当前流程需要导出的信息
    Private iExportInfo As ArrayList = mArrExportInfo

    ' 林木森的年度数组
    Dim Year() As String
    ' 账套Path
    Dim m_Path As String

    Sub New()
        MyBase.New()
        '该调用是 Windows 窗体设计器所必需的。
        InitializeComponent()
        '在 InitializeComponent() 调用之后添加任何初始化。
    End Sub

    ''' <summary>
    ''' Registers this form's settings with the base: yearly collection, financial export only,
    ''' DBase III output, an account file chosen by the *YXCS.MIN pattern, and a data location
    ''' chosen as a folder path. The base is first started with Nothing and then again with the
    ''' filled mFormInfo.
    ''' </summary>
    Public Overrides Sub OnP8Start(ByVal vClsForm As p8Form.clsForm)
        MyBase.OnP8Start(Nothing)

        mFormInfo.eCollectType = CommLib.clsComm.eCollectType.AccountFormat_Year
        '数据采集
        mFormInfo.IntArrExportInfo = New Integer() {CommLib.clsComm.eExportInfo.iExportInfo_Fin}
        '导出数据
        mFormInfo.IntArrDataBaseType = New Integer() {CommLib.DBExpand.eDataBaseType.eDB_DBaseIII}
        '林木森数据库

        mFormInfo.AcctUsePath = False
        ' The pattern matches the per-year account list files. OnLoadAcctFile later reads every
        ' matching file in the chosen folder, not only the one that was picked.
        mFormInfo.AcctFile = "*YXCS.MIN"
        mFormInfo.AcctFileCaption = "林木森帐套文件 (*YXCS.MIN)"

        mFormInfo.DataUsePath = True
        mFormInfo.DataFile = ""
        mFormInfo.DataFileCaption = "请选择数据文件存放路径"
        MyBase.OnP8Start(mFormInfo)
    End Sub
    ''' <summary>
    ''' Returns an empty list, so no search candidates are offered.
    ''' </summary>
    Public Overrides Function OnP8Search() As System.Collections.ArrayList
        Dim MySrcVar As New Hashtable
        Dim MySrcString As New ArrayList

        Return MySrcString
    End Function
    ''' <summary>
    ''' Always returns False, so automatic search never succeeds for this source.
    ''' </summary>
    Public Overrides Function OnAutoSearch(ByVal StartPara As String) As Boolean
        On Error GoTo L0
        Return False
L0:
    End Function
    ''' <summary>
    ''' Ignores the list passed in and gives the base a one-item list holding m_sFile.
    ''' </summary>
    Public Overrides Sub OnTranTableProc(ByVal dbname As ArrayList, ByVal v As Object)
        Dim Mydb As New ArrayList
        Mydb.Add(m_sFile)
        MyBase.OnTranTableProc(Mydb, v)
    End Sub
    ''' <summary>
    ''' Returns without exporting if the base input check fails. For each checked node it loads that
    ''' node's row into vAcct, builds m_Path and sCompanyName, and then calls the base batch
    ''' routine, so the export methods see that account's state. OnTranBatchOK is called once, after
    ''' the loop.
    ''' </summary>
    Public Overrides Function OnTranProc() As Boolean

        ' 数据录入界面检查
        If (Not MyBase.OnCheckInput()) Then Exit Function

        ' 数据转换进度条设置
        pAvi = New CommLib.clsProgress(CommLib.clsProgress.iProgressBarType.iOneBar, Me)
        ' The same progress object is kept both in the form settings and in pAvi.
        mFormInfo.TranPgr = pAvi

        Dim ObjStep As New p8Form.clsProStep(Me)
        pAvi.xSetProgressStep(ObjStep.OnGetSetp, 0)
        '用账套信息文件名做为采集文件名,方便以后分单位结转使用.

        For i As Integer = 0 To TVItems.Nodes.Count - 1
            If TVItems.Nodes.Item(i).Checked Then
                ' Column 2 of the row is the account's full name (fMC).
                m_sFile = TVItems.Nodes.Item(i).Tag.item(2)
                vAcct = IIf(IsNothing(TVItems.Nodes.Item(i).Tag), "", TVItems.Nodes.Item(i).Tag)
                ' Builds the account's year folder. For example, a path X\ABC with CurYear 2008
                ' gives X\ABC\08, under which the CW subfolder holds the data files. CurYear here
                ' is whatever construction or OnLoadPeriod last set.
                m_Path = vAcct.Item(3) & "\" & Strings.Right(CurYear, 2)
                ' Node text of the form "code|name" yields the trimmed part after the first bar,
                ' so "01 | Sales" gives "Sales". Text without a bar is used whole.
                If InStr(TVItems.Nodes.Item(i).Text, "|") > 0 Then
                    sCompanyName = Trim(Split(TVItems.Nodes.Item(i).Text, "|")(1))
                Else
                    sCompanyName = Trim(TVItems.Nodes.Item(i).Text)
                End If
                MyBase.OnTranBatch()
            End If
        Next
        MyBase.OnTranBatchOK()
    End Function

    ''' <summary>
    ''' Builds the account table from the chosen account list or folder, hands it to the base to
    ''' fill the tree, and selects the first account. An empty or missing path leaves after only the
    ''' base reset. Errors are shown in a message box.
    ''' </summary>
    Public Overrides Sub OnLoadTree(ByVal sFile As Object)
        '用户选择账套文件
        On Error GoTo L0
        MyBase.OnLoadTree(Nothing)
        m_DataBaseType = mFormInfo.eDataBaseType

        Dim vComp As DataTable = Nothing
        If (IsNothing(sFile) OrElse sFile = "") Then Exit Sub
        m_sFile = sFile

        ' The eAcct style reads the binary account list; any other style treats the selection as a
        ' data folder.
        If mFormInfo.eCollectStyle = CommLib.clsComm.eCollectStyle.eAcct Then
            vComp = OnLoadAcctFile(m_sFile)
        Else
            vComp = OnLoadDataFile(m_sFile)
        End If

        MyBase.OnLoadTree(vComp)
        OnSelectFristAcct(TVItems)
        Exit Sub
L0:
        MsgBox(Err.Description, MsgBoxStyle.Critical)
    End Sub

    ''' <summary>
    ''' Only nodes tagged with a DataRow, the account nodes, are handled. The row becomes vAcct,
    ''' child nodes are cleared, the company name is taken from the node text, and the year and
    ''' period lists are rebuilt before the base reloads the item. vAcct must be assigned first,
    ''' because OnLoadYear and OnLoadPeriod both read its path and year columns.
    ''' </summary>
    Public Overrides Sub OnLoadTreeItem(ByVal e As System.Windows.Forms.TreeNode)
        '选择不同的账套
        On Error GoTo L0
        MyBase.OnLoadTreeItem(Nothing)

        If e.Tag.GetType Is GetType(DataRow) Then
            vAcct = IIf(IsNothing(e.Tag), "", e.Tag)
            e.Nodes.Clear()

            If InStr(e.Text, "|") > 0 Then
                sCompanyName = Trim(Split(e.Text, "|")(1))
            Else
                sCompanyName = Trim(e.Text)
            End If

            OnLoadYear(0, 0)
            OnLoadPeriod(Nothing)

            MyBase.OnLoadTreeItem(Nothing)
            OnSelectFristAcct(TVItems)

        End If
        Exit Sub
L0:
        MsgBox(Err.Description, MsgBoxStyle.Critical)

    End Sub

    ''' <summary>
    ''' Fixed-length record of the account list file. The byte-array sizes add up to 2268, the
    ''' record size read in OnLoadAcctFile, so changing any SizeConst shifts every later field. Only
    ''' the fields are marshaled, in declaration order; the properties do not affect the layout.
    ''' </summary>
    Structure Book
        '定义结构
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=22)> Public mfBeg() As Byte

        '序号ID xxxxxx999999 例如 L1140000001
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=20)> Public mfZTH() As Byte

        '未知 "0000F4B40300380102"
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=7)> Public fUnknow() As Byte

        '账套简称
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=11)> Public mfZTJC() As Byte

        '账套名称 
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=61)> Public mfMC() As Byte

        '未知
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=1117)> Public fUnknow1() As Byte

        '账套所在目录
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=50)> Private mfPath() As Byte

        '未知
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=980)> Public fUnknow2() As Byte

        ''' <summary>
        ''' Decodes the whole fixed-length array as GB2312, including any padding bytes, so callers
        ''' trim and format the result.
        ''' </summary>
        Public ReadOnly Property fZTH() As String
            Get
                Return System.Text.Encoding.GetEncoding("gb2312").GetString(mfZTH)
            End Get
        End Property
        Public ReadOnly Property fZTJC() As String
            '账套简称
            Get
                Return System.Text.Encoding.GetEncoding("gb2312").GetString(mfZTJC)
            End Get
        End Property
        Public ReadOnly Property fMC() As String
            '账套名称
            Get
                Return System.Text.Encoding.GetEncoding("gb2312").GetString(mfMC)
            End Get
        End Property

        ''' <summary>
        ''' Reads the private mfPath array. OnLoadAcctFile skips a record whose value is empty and
        ''' treats a value without a backslash as a relative folder name.
        ''' </summary>
        Public ReadOnly Property fPath() As String
            '账套所在目录
            Get
                Return System.Text.Encoding.GetEncoding("gb2312").GetString(mfPath)
            End Get
        End Property


    End Structure


    ''' <summary>
    ''' Builds the account table from every *YXCS.MIN file in the folder of the chosen file; the
    ''' chosen name itself only supplies that folder. Each file contributes a year taken from its
    ''' name plus any number of 2268-byte records. A record becomes a row only if its data path is
    ''' non-empty and the folder it names contains CW\MENU.INI. Returns the table, possibly empty,
    ''' when at least one file matched; otherwise, or after an error, it shows a message and returns
    ''' Nothing.
    ''' </summary>
    Public Overloads Function OnLoadAcctFile(ByVal sAcctFile As String) As DataTable
        '采集账套文件[林木森账套文件]
        On Error GoTo L0
        Dim Book As New Book  ' Init
        ' Indices 0 to 2267 give exactly 2268 bytes, one Book record.
        Dim myBytes(2267) As Byte ' 定义缓冲区

        Dim myreader1 As System.IO.FileStream
        Dim BookSize As Integer
        Dim unmanagedPointer As System.IntPtr

        Dim MyData As DataTable = Nothing
        '发票库  
        Dim MyVatInvoiceTable As DataTable

        MyVatInvoiceTable = New DataTable '发票库
        MyVatInvoiceTable.Columns.Add("fZTH")
        MyVatInvoiceTable.Columns.Add("fZTJC")
        MyVatInvoiceTable.Columns.Add("fMC")
        MyVatInvoiceTable.Columns.Add("fPath")
        MyVatInvoiceTable.Columns.Add("fYear")

        Dim sAcct As String = System.IO.Path.GetDirectoryName(sAcctFile)


        ' Dir with a pattern starts an enumeration. Each later parameterless Dir() returns the
        ' next match, and an empty string when none are left.
        sAcctFile = Dir(sAcct & "\" & "*YXCS.MIN")


        Dim iYear As Long = 0
        ' Year is a class-level array, rebuilt from index 0 on each run with one entry per file
        ' found.
        ReDim Year(0)
        Dim iPek As Long = 0

        While sAcctFile <> ""
            ReDim Preserve Year(iYear)
            ' The year is "20" followed by the first two characters of the file name, so a file
            ' named 08YXCS.MIN gives 2008.
            Year(iYear) = "20" & Strings.Left(sAcctFile, 2)
            myreader1 = New FileStream(sAcct & "\" & sAcctFile, FileMode.Open)
            Dim nbytes1 As Integer = myreader1.Read(myBytes, 0, 2268)
            ' A short final read ends the loop, so trailing bytes shorter than a record are
            ' ignored.
            While nbytes1 = 2268
                BookSize = Marshal.SizeOf(GetType(Book))
                ' The structure is obtained by copying the buffer into unmanaged memory and
                ' marshaling it back. That memory is freed right after each conversion.
                unmanagedPointer = Marshal.AllocHGlobal(BookSize)
                Marshal.Copy(myBytes, 0, unmanagedPointer, myBytes.Length)
                Book = CType(Marshal.PtrToStructure(unmanagedPointer, GetType(Book)), Book)
                Marshal.FreeHGlobal(unmanagedPointer)
                '过滤纯行业帐套,帐套路径为空
                '构造正常帐套结构
                If xFormat(xTrim(Book.fPath)) <> "" Then
                    ' A path containing a backslash is taken as a full folder. Any other path is
                    ' treated as a folder name under the parent returned by GetParentPath for the
                    ' account list folder.
                    If InStr(1, xFormat(xTrim(Book.fPath)), "\") <> 0 Then
                        If System.IO.File.Exists(xFormat(xTrim(Book.fPath)) & "\" & "CW" & "\" & "MENU.INI") Then
                            vAcct = MyVatInvoiceTable.NewRow
                            vAcct(0) = xFormat(xTrim(Book.fZTH))
                            ' The short name gets the year appended, so short name ABC in a 2008
                            ' file becomes "ABC(2008)". This keeps the same account
                            ' distinguishable across years in the tree.
                            vAcct(1) = xFormat(xTrim(Book.fZTJC) & "(" & Year(iYear) & ")")
                            vAcct(2) = xFormat(xTrim(Book.fMC))
                            vAcct(3) = xFormat(xTrim(Book.fPath))
                            vAcct(4) = Year(iYear)
                            MyVatInvoiceTable.Rows.Add(vAcct)
                            iPek = iPek + 1

                        End If
                    Else
                        ' As in the absolute case, only folders with CW\MENU.INI are listed.
                        ' OnLoadYear repeats this same check later.
                        If System.IO.File.Exists(GetParentPath(sAcct) & "\" & xFormat(xTrim(Book.fPath)) & "\" & "CW" & "\" & "MENU.INI") Then
                            vAcct = MyVatInvoiceTable.NewRow
                            vAcct(0) = xFormat(xTrim(Book.fZTH))
                            vAcct(1) = xFormat(xTrim(Book.fZTJC) & "(" & Year(iYear) & ")")
                            vAcct(2) = xFormat(xTrim(Book.fMC))
                            ' The path is stored with the GetParentPath prefix used in the check
                            ' above.
                            vAcct(3) = GetParentPath(sAcct) & "\" & xFormat(xTrim(Book.fPath))
                            vAcct(4) = Year(iYear)
                            iPek = iPek + 1
                            MyVatInvoiceTable.Rows.Add(vAcct)
                        End If
                    End If
                End If

                nbytes1 = myreader1.Read(myBytes, 0, 2268)
            End While
            myreader1.Close()
            iYear = iYear + 1
            sAcctFile = Dir()
        End While


        ' iYear counts matching files, not rows. A folder with matching files but no qualifying
        ' records therefore still returns an empty table.
        If iYear = 0 Then
            MsgBox("帐套信息丢失,请手工选择目录,一般情况在" & Chr(&H22) & " 林木森 " & Chr(&H22) & "文件下!", MsgBoxStyle.Information)
        Else
            Return MyVatInvoiceTable
        End If

        Exit Function
L0:
        MsgBox(Err.Description, MsgBoxStyle.Critical)
    End Function

    ''' <summary>
    ''' Used when the collect style is not eAcct, and makes the chosen folder itself the only
    ''' account. Returns Nothing if the folder does not exist. The row uses the folder name as both
    ''' short and full name, together with year "0000".
    ''' </summary>
    Public Overloads Function OnLoadDataFile(ByVal sFile As String) As DataTable
        '采集账套文件
        On Error GoTo L0

        Dim MyData As DataTable = Nothing

        If Not System.IO.Directory.Exists(sFile) Then Exit Function

        MyData = New DataTable
        MyData.Columns.Add("fZTH")
        MyData.Columns.Add("fZTJC")
        MyData.Columns.Add("fMC")
        MyData.Columns.Add("fPath")
        MyData.Columns.Add("fYear")

        Dim vAcct As DataRow

        vAcct = MyData.NewRow
        vAcct("fZTH") = 1
        vAcct("fZTJC") = xGetFileNameWOExt(sFile)
        vAcct("fMC") = xGetFileNameWOExt(sFile)
        vAcct("fPath") = sFile
        ' "0000" tells OnLoadYear to discover the years from the two-digit subfolders instead of
        ' using a fixed year.
        vAcct("fYear") = "0000"
        MyData.Rows.Add(vAcct)

        Return MyData
L0:
        MsgBox(Err.Description, MsgBoxStyle.Critical)
    End Function


    ''' <summary>
    ''' Decides the year range for vAcct. If its folder lacks CW\MENU.INI, it shows a message and
    ''' returns without informing the base. A real year in column 4 becomes both start and end. For
    ''' "0000", each two-character numeric subfolder becomes a year, so 07 and 08 give 2007 and
    ''' 2008, and the first and last found in Dir order are passed on. With no such subfolder, the
    ''' range stays "0000" to "0000".
    ''' </summary>
    Public Overrides Function OnLoadYear(ByVal iStartYear As Integer, ByVal iEndYear As Integer) As Boolean
        Dim iPek As Long = 0
        Dim vYear1 As Object = New Object(0) {}
        If Not System.IO.File.Exists(vAcct.Item(3) & "\" & "CW" & "\" & "MENU.INI") Then
            MsgBox("该文件夹下没有数据或路径选择有误,一般情况在" & Chr(&H22) & " 林木森 " & Chr(&H22) & "文件夹下一层的文件夹!", MsgBoxStyle.Critical)
            Exit Function
        Else
            vYear1(0) = vAcct.Item(4)

            If vAcct.Item(4) = "0000" Then
                Dim MyFile1 As String = Dir(vAcct.Item(3) & "\", FileAttribute.Directory)

                While MyFile1 <> ""
                    If MyFile1 <> "." And MyFile1 <> ".." Then
                        ' A name is kept only if it has exactly two characters and xFormat with
                        ' iInteger gives a non-zero value.
                        If Len(MyFile1) = 2 And xFormat(MyFile1, iDataFormat.iInteger) <> 0 Then
                            ReDim Preserve vYear1(iPek)
                            vYear1(iPek) = "20" & MyFile1
                            iPek = iPek + 1
                        End If
                    End If
                    MyFile1 = Dir()
                End While
            End If

            '按年返回可以结转的会计期间
            MyBase.OnLoadYear(vYear1(0), vYear1(UBound(vYear1)))
        End If
    End Function
    ''' <summary>
    ''' Offers months 1 to 12 for any year. It also resets CurYear from mFormInfo.iBegYear and
    ''' m_Path from vAcct, so a start year of 2008 points the export at the folder ending in 08.
    ''' </summary>
    Public Overrides Function OnLoadPeriod(ByVal arrPeriod As System.Collections.ArrayList) As Boolean
        MyBase.OnLoadPeriod(Nothing)
        '按年返回可以结转的会计期间
        Dim arrP As New ArrayList
        CurYear = mFormInfo.iBegYear
        m_Path = vAcct.Item(3) & "\" & Strings.Right(CurYear, 2)
        For i As Long = 1 To 12
            arrP.Add(i)
        Next
        MyBase.OnLoadPeriod(arrP)
    End Function

    ''' <summary>
    ''' Writes the period file for CurYear as 12 monthly periods through the export class, then
    ''' advances the progress step. Returns False if that export fails or the user has stopped.
    ''' </summary>
    Private Function OnTranPeriod() As Boolean
        Dim bRet As Boolean = False

        If Not mExportClass.xExportPeriod(sExportPath, CommLib.clsComm.ePeriodType.iPeriodMonth, 12, 0, CurYear, pAvi, mFormInfo.MyP8Client) Then Exit Function

        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()

        Return True

    End Function

    ''' <summary>
    ''' No project data is read from the source files; the project type file comes from
    ''' xExportZeroFile.
    ''' </summary>
    Private Function OnTranProjectType() As Boolean
        Dim sTip As String = ""
        Dim bRet As Boolean = False

        iMaxProjectCount = 0

        If Not mExportClass.xExportZeroFile(sExportPath, CommLib.clsExportTran.eExportFileType.iExportProjectType, pAvi) Then Exit Function
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()

        Return True

    End Function

    ''' <summary>
    ''' Same as OnTranProjectType, but for the project file kind.
    ''' </summary>
    Private Function OnTranProject() As Boolean
        Dim sTip As String = ""
        Dim bRet As Boolean = False

        If Not mExportClass.xExportZeroFile(sExportPath, CommLib.clsExportTran.eExportFileType.iExportProject, pAvi) Then Exit Function
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()

        Return True
    End Function

    ''' <summary>
    ''' Uses the balance file &lt;m_Path&gt;\CW\&lt;prefix&gt;CWTZ.MIN, where the prefix is
    ''' xGetFileNameWOExt of m_Path, as the source for accounts. If that file is missing,
    ''' xExportZeroFile writes the account file instead. The progress step is advanced here only on
    ''' that fallback path.
    ''' </summary>
    Private Function OnTranAccount() As Boolean
        Dim sTip As String = ""
        Dim bRet As Boolean = False

        If System.IO.File.Exists(m_Path & "\" & "CW" & "\" & xGetFileNameWOExt(m_Path) & "CWTZ.MIN") Then
            If Not OnExport_Account(sExportPath, pAvi) Then
                Exit Function
            End If
        Else
            If Not mExportClass.xExportZeroFile(sExportPath, CommLib.clsExportTran.eExportFileType.iExportAccount, pAvi) Then Exit Function
            If pAvi.xStoped Then Exit Function
            pAvi.xAddStep()
        End If

        Return True

    End Function

    ''' <summary>
    ''' Same choice for balances: the balance file feeds OnExport_GLBal with the selected period
    ''' range, otherwise xExportZeroFile writes the balance file.
    ''' </summary>
    Private Function OnTranGLBal() As Boolean
        If System.IO.File.Exists(m_Path & "\" & "CW" & "\" & xGetFileNameWOExt(m_Path) & "CWTZ.MIN") Then
            If Not OnExport_GLBal(sExportPath, BegPeriod, EndPeriod, pAvi) Then
                Exit Function
            End If
        Else
            If Not mExportClass.xExportZeroFile(sExportPath, CommLib.clsExportTran.eExportFileType.iExportGLBal, pAvi) Then Exit Function
            If pAvi.xStoped Then Exit Function
            pAvi.xAddStep()
        End If
        Return True
    End Function

    ''' <summary>
    ''' Fixed-length entry of the monthly voucher files. The field sizes add up to 564, the byte
    ''' count OnTranGLVoucher reads per entry. The fields interleave with the properties, but only
    ''' the fields are marshaled, in declaration order.
    ''' </summary>
    Structure Vou
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=2)> Public mfBeg() As Byte
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=4)> Public mfBeg1() As Byte
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=16)> Public mfBeg2() As Byte
        '凭证编号            例如 L10070001
        '例如 L10130001 该凭证日期为：24-8-2001
        '例如 L10060008  该凭证日期为：18-8-2001(bug)
        '中间日期位置,处理是,该值减1900(为Int型),然后再除以365去,其结果除以12就是年度,再除以365的结果除以12就是期间.

        Public ReadOnly Property fBeg1() As Integer
            Get
                '凭证编号(对日期有影响)
                Return System.BitConverter.ToInt32(mfBeg1, 0)
            End Get
        End Property

        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=20)> Public mfPZH() As Byte
        Public ReadOnly Property fPZH() As String
            Get
                '凭证编号
                Return System.Text.Encoding.GetEncoding("gb2312").GetString(mfPZH)
            End Get
        End Property
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=20)> Public mfKM() As Byte
        Public ReadOnly Property fKM() As String
            Get
                '会计科目
                Return System.Text.Encoding.GetEncoding("gb2312").GetString(mfKM)
            End Get
        End Property
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=61)> Public mfKMMC() As Byte
        Public ReadOnly Property fKMMC() As String
            Get
                '科目名称
                Return System.Text.Encoding.GetEncoding("gb2312").GetString(mfKMMC)
            End Get
        End Property
        ''' <summary>
        ''' Amounts are stored as 8-byte doubles and read with BitConverter in the machine's byte
        ''' order.
        ''' </summary>
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=8)> Public mfDebit() As Byte
        Public ReadOnly Property fDebit() As Double
            Get
                '借方金额
                Return System.BitConverter.ToDouble(mfDebit, 0)
            End Get
        End Property
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=8)> Public mfCredit() As Byte
        Public ReadOnly Property fCredit() As Double
            Get
                '贷方金额
                Return System.BitConverter.ToDouble(mfCredit, 0)
            End Get
        End Property

        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=51)> Private mfZY() As Byte
        Public ReadOnly Property fZY() As String
            Get
                '摘要
                Return System.Text.Encoding.GetEncoding("gb2312").GetString(mfZY)
            End Get
        End Property
        ''' <summary>
        ''' Attachment count is stored as a 32-bit integer, and the property returns it converted to
        ''' text.
        ''' </summary>
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=4)> Public mfFj() As Byte
        Public ReadOnly Property fFj() As String
            Get
                '附件张数
                Return System.BitConverter.ToInt32(mfFj, 0)
            End Get
        End Property

        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=180)> Public fUnknow() As Byte

        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=11)> Public mfZdr() As Byte
        Public ReadOnly Property fZdr() As String
            '制单人
            Get
                Return System.Text.Encoding.GetEncoding("gb2312").GetString(mfZdr)
            End Get
        End Property
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=148)> Public fUnknow1() As Byte

        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=9)> Public mfRq() As Byte
        ''' <summary>
        ''' Decodes the 9 date bytes one at a time with the system default code page and joins the
        ''' characters. The voucher filter then requires exactly 8 characters after trimming, in the
        ''' form yyyyMMdd.
        ''' </summary>
        Public ReadOnly Property fRq() As String
            '凭证日期
            Get
                Dim strtemp As String = ""
                Dim MyRet As String = strtemp
                If (mfRq Is Nothing) OrElse (mfRq.Length = 0) Then Return MyRet
                For i As Integer = 0 To mfRq.Length - 1
                    '日期测试
                    strtemp = strtemp & System.Text.Encoding.Default.GetString(New Byte() {mfRq(i)}, 0, 1)
                Next
                MyRet = strtemp
                Return MyRet
            End Get
        End Property
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=22)> Public fUnknow2() As Byte '标志凭证已过账 0C 80 00 00 读旧凭证不是为0
    End Structure
    ''' <summary>
    ''' Fixed-length account record of CWTZ.MIN. The sizes add up to 1020, the byte count read by
    ''' OnExport_Account and OnExport_GLBal. After the code, the name and the year debit and credit
    ''' balances come twelve monthly debit values and then twelve monthly credit values. Each of
    ''' these is an 8-byte double followed by a 16-byte gap, and its suffix is its month number.
    ''' </summary>
    Structure Bal
        '帐套为月末余额式帐套
        '定义结构
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=2)> Public mfBeg() As Byte
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=4)> Public mfBeg1() As Byte
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=16)> Public mfBeg2() As Byte
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=20)> Public mfkm() As Byte
        Public ReadOnly Property fBeg1() As Integer
            Get
                Return System.BitConverter.ToInt32(mfBeg1, 0)
            End Get
        End Property
        Public ReadOnly Property fkm() As String
            Get
                '科目代码
                Return System.Text.Encoding.GetEncoding("gb2312").GetString(mfkm)
            End Get
        End Property
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=7)> Public mfUnknow() As Byte '未知
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=51)> Public mfKMMC() As Byte
        Public ReadOnly Property fKMMC() As String
            Get
                '科目名称
                Return System.Text.Encoding.GetEncoding("gb2312").GetString(mfKMMC)
            End Get
        End Property
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=23)> Public mfUnknow1() As Byte  '未知
        ''' <summary>
        ''' Used as the year-start debit balance. Whether it is positive also decides the sign flip
        ''' applied in OnExport_GLBal.
        ''' </summary>
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=8)> Public mfYDBal() As Byte
        Public ReadOnly Property fYDBal() As Double
            Get
                '年度借方余额
                Return System.BitConverter.ToDouble(mfYDBal, 0)
            End Get
        End Property
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=16)> Public mfUnknow2() As Byte '未知
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=8)> Public mfYCBal() As Byte
        Public ReadOnly Property fYCBal() As Double
            Get
                '年度贷方余额
                Return System.BitConverter.ToDouble(mfYCBal, 0)
            End Get
        End Property
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=16)> Public mfUnknow3() As Byte '未知
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=96)> Public mfUnknow4() As Byte '未知
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=8)> Public mfDebit1() As Byte
        Public ReadOnly Property fDebit1() As Double
            Get
                Return System.BitConverter.ToDouble(mfDebit1, 0)
            End Get
        End Property
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=16)> Public mfUnknow5() As Byte '未知
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=8)> Public mfDebit2() As Byte
        Public ReadOnly Property fDebit2() As Double
            Get
                Return System.BitConverter.ToDouble(mfDebit2, 0)
            End Get
        End Property
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=16)> Public mfUnknow6() As Byte '未知
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=8)> Public mfDebit3() As Byte
        Public ReadOnly Property fDebit3() As Double
            Get
                Return System.BitConverter.ToDouble(mfDebit3, 0)
            End Get
        End Property
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=16)> Public mfUnknow7() As Byte '未知
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=8)> Public mfDebit4() As Byte
        Public ReadOnly Property fDebit4() As Double
            Get
                Return System.BitConverter.ToDouble(mfDebit4, 0)
            End Get
        End Property
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=16)> Public mfUnknow8() As Byte '未知
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=8)> Public mfDebit5() As Byte
        Public ReadOnly Property fDebit5() As Double
            Get
                Return System.BitConverter.ToDouble(mfDebit5, 0)
            End Get
        End Property
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=16)> Public mfUnknow9() As Byte '未知
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=8)> Public mfDebit6() As Byte
        Public ReadOnly Property fDebit6() As Double
            Get
                Return System.BitConverter.ToDouble(mfDebit6, 0)
            End Get
        End Property
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=16)> Public mfUnknow10() As Byte '未知
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=8)> Public mfDebit7() As Byte
        Public ReadOnly Property fDebit7() As Double
            Get
                Return System.BitConverter.ToDouble(mfDebit7, 0)
            End Get
        End Property
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=16)> Public mfUnknow11() As Byte '未知
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=8)> Public mfDebit8() As Byte
        Public ReadOnly Property fDebit8() As Double
            Get
                Return System.BitConverter.ToDouble(mfDebit8, 0)
            End Get
        End Property
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=16)> Public mfUnknow12() As Byte '未知
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=8)> Public mfDebit9() As Byte
        Public ReadOnly Property fDebit9() As Double
            Get
                Return System.BitConverter.ToDouble(mfDebit9, 0)
            End Get
        End Property
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=16)> Public mfUnknow13() As Byte '未知
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=8)> Public mfDebit10() As Byte
        Public ReadOnly Property fDebit10() As Double
            Get
                Return System.BitConverter.ToDouble(mfDebit10, 0)
            End Get
        End Property
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=16)> Public mfUnknow14() As Byte '未知
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=8)> Public mfDebit11() As Byte
        Public ReadOnly Property fDebit11() As Double
            Get
                Return System.BitConverter.ToDouble(mfDebit11, 0)
            End Get
        End Property
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=16)> Public mfUnknow15() As Byte '未知
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=8)> Public mfDebit12() As Byte
        Public ReadOnly Property fDebit12() As Double
            Get
                Return System.BitConverter.ToDouble(mfDebit12, 0)
            End Get
        End Property
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=16)> Public mfUnknow16() As Byte '未知


        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=8)> Public mfCredit1() As Byte
        Public ReadOnly Property fCredit1() As Double
            Get
                Return System.BitConverter.ToDouble(mfCredit1, 0)
            End Get
        End Property
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=16)> Public mfUnknow17() As Byte '未知
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=8)> Public mfCredit2() As Byte
        Public ReadOnly Property fCredit2() As Double
            Get
                Return System.BitConverter.ToDouble(mfCredit2, 0)
            End Get
        End Property
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=16)> Public mfUnknow18() As Byte '未知
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=8)> Public mfCredit3() As Byte
        Public ReadOnly Property fCredit3() As Double
            Get
                Return System.BitConverter.ToDouble(mfCredit3, 0)
            End Get
        End Property
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=16)> Public mfUnknow19() As Byte '未知
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=8)> Public mfCredit4() As Byte
        Public ReadOnly Property fCredit4() As Double
            Get
                Return System.BitConverter.ToDouble(mfCredit4, 0)
            End Get
        End Property
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=16)> Public mfUnknow20() As Byte '未知
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=8)> Public mfCredit5() As Byte
        Public ReadOnly Property fCredit5() As Double
            Get
                Return System.BitConverter.ToDouble(mfCredit5, 0)
            End Get
        End Property
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=16)> Public mfUnknow21() As Byte '未知
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=8)> Public mfCredit6() As Byte
        Public ReadOnly Property fCredit6() As Double
            Get
                Return System.BitConverter.ToDouble(mfCredit6, 0)
            End Get
        End Property
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=16)> Public mfUnknow22() As Byte '未知
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=8)> Public mfCredit7() As Byte
        Public ReadOnly Property fCredit7() As Double
            Get
                Return System.BitConverter.ToDouble(mfCredit7, 0)
            End Get
        End Property
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=16)> Public mfUnknow23() As Byte '未知
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=8)> Public mfCredit8() As Byte
        Public ReadOnly Property fCredit8() As Double
            Get
                Return System.BitConverter.ToDouble(mfCredit8, 0)
            End Get
        End Property
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=16)> Public mfUnknow24() As Byte '未知
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=8)> Public mfCredit9() As Byte
        Public ReadOnly Property fCredit9() As Double
            Get
                Return System.BitConverter.ToDouble(mfCredit9, 0)
            End Get
        End Property
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=16)> Public mfUnknow25() As Byte '未知
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=8)> Public mfCredit10() As Byte
        Public ReadOnly Property fCredit10() As Double
            Get
                Return System.BitConverter.ToDouble(mfCredit10, 0)
            End Get
        End Property
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=16)> Public mfUnknow26() As Byte '未知
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=8)> Public mfCredit11() As Byte
        Public ReadOnly Property fCredit11() As Double
            Get
                Return System.BitConverter.ToDouble(mfCredit11, 0)
            End Get
        End Property
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=16)> Public mfUnknow27() As Byte '未知
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=8)> Public mfCredit12() As Byte
        Public ReadOnly Property fCredit12() As Double
            Get
                Return System.BitConverter.ToDouble(mfCredit12, 0)
            End Get
        End Property
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=16)> Public mfUnknow28() As Byte '未知
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=177)> Public mfUnknow29() As Byte '未知
    End Structure
    ''' <summary>
    ''' Writes Voucher.txt from the monthly voucher files for BegPeriod to EndPeriod. For each month
    ''' it lists the matching files in the CW folder, maps every 564-byte entry to Vou and keeps the
    ''' valid entries in a table. It then sorts that table and writes one tab-separated line per
    ''' row. ItemID and the line count i carry over across files and months. Both the success and
    ''' the error path close the writer and run DoExchange on the file, and the result is True only
    ''' on success.
    ''' </summary>
    Private Function OnTranGLVoucher() As Boolean
        '转换会计凭证
        On Error GoTo L1
        Dim Vou As New Vou  ' Init
        Dim BookSize As Integer
        Dim unmanagedPointer As System.IntPtr
        Dim strM As String
        Dim sPZType As String = ""
        Dim lGroup As Long
        Dim ItemID As Long
        Dim MyGoal As Boolean = False

        Dim sVFile As String = sExportPath & "\Voucher.txt"
        Dim myTempPZ As String
        ' The writer is created before any reading, so Voucher.txt is truncated even when no
        ' voucher file exists.
        Dim fsM As New System.IO.StreamWriter(sVFile, False, System.Text.Encoding.Default)

        Dim myBytes() As Byte ' 定义缓冲区
        Dim myreader As System.IO.BinaryReader = Nothing

        pAvi.xSetTipText("正在搜索凭证信息...")
        pAvi.xSetProgressValue(0)

        pAvi.xSetTipText("正在导出凭证信息...")
        pAvi.xSetProgressStep(1, 0)

        Dim i As Long
        Dim j As Long
        Dim myPeriodNum As Long
        Dim sFile As String
        Dim vAcctData As DataTable
        Dim vRow As DataRow
        Dim vDvData As DataView
        Dim row As DataRow

        For j = BegPeriod To EndPeriod  ' 按月循环
            ' With prefix P and j = 3, the pattern is P03PZ*.MIN.
            sFile = Dir(m_Path & "\" & "CW" & "\" & xGetFileNameWOExt(m_Path) & Format(j, "00") & "PZ" & "*.MIN", FileAttribute.Normal)

            While sFile <> ""  ' 按月遍历凭证文件
                myreader = New BinaryReader(File.OpenRead(m_Path & "\" & "CW" & "\" & sFile))
                ' A new table is made for each file, so the sort below only reorders the entries
                ' within one file.
                vAcctData = New DataTable
                vAcctData.TableName = "AcctData"
                vAcctData.Columns.Add("fID")                  '编号
                vAcctData.Columns.Add("fDate")               '日期
                vAcctData.Columns.Add("fPeriod")            '月份
                vAcctData.Columns.Add("fGroup")           '凭证类型
                vAcctData.Columns.Add("fGroupNum")  '凭证号
                vAcctData.Columns.Add("fFJ")                    '附件数
                vAcctData.Columns.Add("fCode")              '科目代码(核算项目)
                vAcctData.Columns.Add("fSummary")       '摘要
                vAcctData.Columns.Add("fDebit")               '借方发生额
                vAcctData.Columns.Add("fCredit")              '贷方发生额
                vAcctData.Columns.Add("fMaker")             '制单

                ' Reads one 564-byte entry per pass until the stream position reaches its length.
                While myreader.BaseStream.Length > (myreader.BaseStream.Position)
                    myBytes = myreader.ReadBytes(564)
                    BookSize = Marshal.SizeOf(GetType(Vou))
                    unmanagedPointer = Marshal.AllocHGlobal(BookSize)
                    Marshal.Copy(myBytes, 0, unmanagedPointer, myBytes.Length)
                    Vou = CType(Marshal.PtrToStructure(unmanagedPointer, GetType(Vou)), Vou)
                    Marshal.FreeHGlobal(unmanagedPointer)
                    '过滤科目代码为"&"
                    If (xFormat(xTrim(Vou.fKM)) <> "&") And
                        Len(xFormat(xTrim(Vou.fPZH))) > 6 And Len(xFormat(xTrim(Vou.fRq))) = 8 And xFormat(Vou.fBeg1, iDataFormat.iInteger) <> -1 Then
                        '导出所有的凭证 前4位为凭证类型编码 后为凭证号

                        myPeriodNum = j
                        ' The voucher group is the single character after "PZ" in the file name,
                        ' so P03PZ2.MIN gives 2. It is assigned to a Long, so a non-digit
                        ' character raises an error that lands in the L1 handler.
                        lGroup = Mid(sFile, InStr(1, sFile, "PZ") + 2, 1)
                        myTempPZ = Strings.Left(xFormat(xTrim(Vou.fPZH)), 4) ' 凭证类型
                        ' ItemID grows whenever the first four characters of the voucher number
                        ' differ from those of the previous kept entry. For example, numbers
                        ' A001x, A001y and A002z get IDs 1, 1 and 2. The comparison carries over
                        ' from the previous file.
                        If sPZType <> myTempPZ Then
                            ItemID = ItemID + 1
                            sPZType = myTempPZ
                        End If
                        vRow = vAcctData.NewRow
                        vRow("fID") = ItemID                             'ID
                        ' Reformats yyyyMMdd as yyyy-MM-dd, so 20080315 becomes 2008-03-15.
                        vRow("fDate") = Strings.Left(xFormat(xTrim(Vou.fRq)), 4) & "-" & Mid(xFormat(xTrim(Vou.fRq)), 5, 2) & "-" & Strings.Right(xFormat(xTrim(Vou.fRq)), 2) '日期
                        vRow("fPeriod") = myPeriodNum                '期间号
                        vRow("fGroup") = lGroup                           '凭证类型
                        vRow("fGroupNum") = myTempPZ                 '凭证号
                        vRow("fFJ") = xFormat(Vou.fFj, iDataFormat.iInteger)                      '附件数
                        vRow("fCode") = xFormat(xTrim(Vou.fKM), , , 255)       '科目代码(核算项目)
                        vRow("fSummary") = xFormat(xTrim(Vou.fZY), , , 255)    '摘要
                        vRow("fDebit") = xFormat(Vou.fDebit, iDataFormat.iDouble, 0, 2)                 '借方发生额
                        vRow("fCredit") = xFormat(Vou.fCredit, iDataFormat.iDouble, 0, 2)               '贷方发生额
                        vRow("fMaker") = xFormat(xTrim(Vou.fZdr), , , 255)    '制单
                        vAcctData.Rows.Add(vRow)
                    End If
                End While

                vDvData = vAcctData.DefaultView
                ' The columns were added without a type, so they are all strings and the sort is
                ' textual. The yyyy-MM-dd date still sorts chronologically, while group and number
                ' compare character by character.
                vDvData.Sort = "fDate,fGroup,fGroupNum"
                '遍历凭证记录
                For Each row In vDvData.ToTable().Rows
                    With row
                        strM = .Item("fID")
                        strM = strM & vbTab & .Item("fDate")
                        strM = strM & vbTab & xFormat(.Item("fPeriod"))
                        strM = strM & vbTab & xFormat(.Item("fGroup"))
                        strM = strM & vbTab & xFormat(.Item("fGroupNum"))
                        strM = strM & vbTab & xFormat(.Item("fFJ"), iDataFormat.iInteger)
                        strM = strM & vbTab & xFormat(.Item("fCode"))
                        ' Six tabs plus the next field's leading tab leave six empty columns
                        ' between the account code and the summary.
                        strM = strM & Replace(Space(6), " ", vbTab)
                        strM = strM & vbTab & xFormat(.Item("fSummary"))
                        strM = strM & vbTab & xFormat(.Item("fDebit"), iDataFormat.iDouble)
                        strM = strM & vbTab & xFormat(.Item("fCredit"), iDataFormat.iDouble)
                        ' Two fixed zero columns come before the maker, so every line has 19
                        ' tab-separated fields.
                        strM = strM & vbTab & "0"
                        strM = strM & vbTab & "0"
                        strM = strM & vbTab & xFormat(.Item("fMaker"))
                        fsM.WriteLine(strM) '接收数据
                        i = i + 1

                        pAvi.xSetTipText("正在导出会计凭证" + "(" & i & ")...")
                        ' Exit While leaves the file loop for the current month, which skips the
                        ' close that follows it. The reader is closed after the month loop, and
                        ' the stop check after the file loop then ends the month loop.
                        If pAvi.xStoped Then
                            xWriteLogs(sExportPath, "导出会计凭证出错: 用户中断导出!", True)
                            Exit While
                        End If
                    End With
                Next

                myreader.Close()
                sFile = Dir()
            End While
            If pAvi.xStoped Then Exit For
        Next
        ' From here on, errors are ignored, so the writer is still flushed and closed even if
        ' closing the reader fails.
        On Error Resume Next '先flush再close
        If myreader IsNot Nothing Then
            myreader.Close()
        End If
        fsM.Flush()
        fsM.Close()
        fsM.Dispose()

        ' DoExchange is run on the finished file in both the success and the error path.
        DoExchange(sVFile)
        xWriteLogs(sExportPath, "导出凭证记录数: " & i, True)
        MyGoal = True
        Return MyGoal
' The handler logs and shows the error, closes whatever is open and still processes the partly
' written file. MyGoal stays False.
L1:
        Dim sErr As String = Err.Description
        xWriteLogs(sExportPath, "导出凭证出错: " & sErr, True)
        MsgBox("导出凭证出错: " & sErr, MsgBoxStyle.Critical)
        On Error Resume Next
        myreader.Close()
        fsM.Flush()
        fsM.Close()
        fsM.Dispose()

        DoExchange(sVFile)
        Return MyGoal
    End Function

    ''' <summary>
    ''' Reloads the year, period range, export path and export info from the shared globals, then
    ''' writes the definition file. If financial data is requested, it runs periods, project types,
    ''' projects, accounts, balances and vouchers in that order, each only when its file type is
    ''' selected. The first failing step ends the function with False, and OnExportOK is reached
    ''' only after every step passes. Errors are logged and also return False.
    ''' </summary>
    Public Overrides Function OnMyTranProc() As Boolean
        '进行真正的数据转换工作,当前期，结转期为选择的期,会计期间总为BegPeriod,BegPeriod
        On Error GoTo L0
        Dim MyTranOK As Boolean = False

        CurYear = iCurYear
        BegPeriod = iBegPeriod
        EndPeriod = iEndPeriod
        sExportPath = sTmpExportPath
        iExportInfo = mArrExportInfo
        pAvi.xSetTipText("正在创建主文件...")
        ' The period count is EndPeriod - BegPeriod + 1, so periods 3 to 5 declare 3 periods.
        If Not mExportClass.xExportDefineFile(m_ClsMenu, sExportPath, mFormInfo.eDataBaseType, iExportInfo, EndPeriod - BegPeriod + 1, CurYear, BegPeriod, EndPeriod, "", 0, 0, "", "") Then Exit Function
        pAvi.xAddStep()


        If iExportInfo.Contains(CommLib.clsComm.eExportInfo.iExportInfo_Fin) Then

            If CheckExportFile(eExportFileType.iExportPeriod) Then

                If Not OnTranPeriod() Then Exit Function

            End If

            If CheckExportFile(eExportFileType.iExportProjectType) Then

                If Not OnTranProjectType() Then Exit Function

            End If

            If CheckExportFile(eExportFileType.iExportProject) Then

                If Not OnTranProject() Then Exit Function

            End If

            If CheckExportFile(eExportFileType.iExportAccount) Then

                If Not OnTranAccount() Then Exit Function

            End If


            '转换会计科目余额表(会计科目余额表)
            If CheckExportFile(eExportFileType.iExportGLBal) Then

                If Not OnTranGLBal() Then Exit Function

            End If

            If CheckExportFile(eExportFileType.iExportGLVoucher) Then

                If Not OnTranGLVoucher() Then Exit Function

            End If

        End If

        mExportClass.OnExportOK()

        Return True
L0:
        xWriteLogs(sExportPath, "导出数据失败:" & Err.Description, True)


    End Function


    ''' <summary>
    ''' True when the numeric value of the given file type is in the selected list
    ''' mArrExportFileType.
    ''' </summary>
    Public Function CheckExportFile(ByVal i As eExportFileType) As Boolean
        Return mclsExportFileType.mArrExportFileType.Contains(Val(i))
    End Function

    ''' <summary>
    ''' Writes Account.txt from CWTZ.MIN, one line per valid 1020-byte record: code, name, first
    ''' character of the code, balance sign, a zero and six empty trailing columns. A record is
    ''' skipped when its trimmed code has one character or fewer, its name is "&amp;" or fBeg1 is
    ''' -1. On success it closes both files, runs DoExchange and returns True. On error it logs and
    ''' shows a message, still closes and processes the file, and returns False.
    ''' </summary>
    Private Function OnExport_Account(ByVal sExportPath As String, ByVal pAvi As CommLib.clsProgress) As Boolean
        On Error GoTo L0
        Dim Account As New Bal  ' Init
        Dim myBytes(1019) As Byte ' 定义缓冲区
        Dim myreader1 As System.IO.FileStream
        Dim BookSize As Integer
        Dim unmanagedPointer As System.IntPtr
        Dim strM As String
        Dim ItemID As Long
        Dim iSign As Integer
        Dim MyGoal As Boolean = False

        Dim mfsM1 As System.IO.FileStream
        Dim sFile As String = sExportPath & "\Account.txt"

        ' FileMode.Create truncates any existing Account.txt.
        mfsM1 = New System.IO.FileStream(sFile, FileMode.Create, FileAccess.ReadWrite)

        pAvi.xSetTipText("正在搜索科目信息...")
        pAvi.xSetProgressValue(0)

        pAvi.xSetTipText("正在导出科目信息...")
        pAvi.xSetProgressStep(1, 0)


        ' FileMode.Open raises an error if the file is missing, and that error is handled at L0.
        myreader1 = New FileStream(m_Path & "\" & "CW" & "\" & xGetFileNameWOExt(m_Path) & "CWTZ.MIN", FileMode.Open)

        Dim nbytes1 As Integer = myreader1.Read(myBytes, 0, 1020)

        Dim sBuf() As Byte

        While nbytes1 = 1020
            BookSize = Marshal.SizeOf(GetType(Bal))
            unmanagedPointer = Marshal.AllocHGlobal(BookSize)
            Marshal.Copy(myBytes, 0, unmanagedPointer, myBytes.Length)
            Account = CType(Marshal.PtrToStructure(unmanagedPointer, GetType(Bal)), Bal)
            Marshal.FreeHGlobal(unmanagedPointer)

            '过滤科目代码为&或长度为0的科目
            If (Len(xFormat(xTrim(Account.fkm))) > 1) And (xFormat(xTrim(Account.fKMMC)) <> "&") And (xFormat(Account.fBeg1, iDataFormat.iInteger) <> -1) Then

                strM = xFormat(xTrim(Account.fkm))
                strM = strM & vbTab & xFormat(xTrim(Account.fKMMC))

                '科目代码有"1,2,3,4,5,6"开头的为资产和成本.其他的为负债,权益,损益
                strM = strM & vbTab & Strings.Left(xFormat(xTrim(Account.fkm)), 1)

                ' A positive year debit balance gives sign 1; otherwise a positive year credit
                ' balance gives -1. When neither is positive, codes starting with "1" give 1 and
                ' all others -1, so code 2202 with both balances zero gives -1.
                If xFormat(Account.fYDBal, iDataFormat.iDouble) > 0 Then
                    '年度期初余额借方大于零,余额为正常余额
                    iSign = 1
                ElseIf xFormat(Account.fYCBal, iDataFormat.iDouble) > 0 Then
                    '年度期初余额贷方大于零,余额为负数
                    iSign = -1
                Else
                    '借贷均为零
                    If Strings.Left(xFormat(xTrim(Account.fkm)), 1) = "1" Then
                        iSign = 1
                    Else
                        iSign = -1
                    End If
                End If
                strM = strM & vbTab & iSign

                strM = strM & vbTab & "0"

                ' The line is written as raw bytes in the system default code page, so the line
                ' break must be appended here.
                strM = strM & Replace(Space(6), " ", vbTab) & vbNewLine

                sBuf = System.Text.Encoding.Default.GetBytes(strM)
                mfsM1.Write(sBuf, 0, sBuf.Length)

                ItemID = ItemID + 1
                ' The tip text is updated only on every 1000th exported account.
                If ItemID Mod 1000 = 0 Then
                    pAvi.xSetTipText("正在导出会计科目" + "(" & ItemID & ")...")
                End If
            End If
            ' The stop check runs for every record, including skipped ones.
            If pAvi.xStoped Then
                xWriteLogs(sExportPath, "导出会计科目出错: 用户中断导出!", True)
                Exit While
            End If

            nbytes1 = myreader1.Read(myBytes, 0, 1020)

        End While

        On Error Resume Next
        myreader1.Close()
        myreader1.Dispose()

        mfsM1.Close()
        mfsM1.Dispose()

        DoExchange(sFile)
        xWriteLogs(sExportPath, "导出科目记录数: " & ItemID, True)
        MyGoal = True
        Return MyGoal
L0:
        Dim sErr As String = Err.Description
        xWriteLogs(sExportPath, "导出科目出错: " & sErr, True)
        MsgBox("导出科目出错: " & sErr, MsgBoxStyle.Critical)
        On Error Resume Next
        myreader1.Close()
        myreader1.Dispose()

        mfsM1.Close()
        mfsM1.Dispose()

        DoExchange(sFile)
        Return MyGoal
    End Function

    ''' <summary>
    ''' Writes Balance.txt from CWTZ.MIN, using the same record filter as OnExport_Account. The
    ''' parameters shadow the class fields of the same names. When OnIsZZGLBal is true, it writes
    ''' one line per period in BegPeriod..EndPeriod with the opening balance and that month's debit
    ''' and credit. Otherwise it writes one line per account with only the opening balance of
    ''' BegPeriod. The result, cleanup and DoExchange follow the same pattern as OnExport_Account.
    ''' </summary>
    Private Function OnExport_GLBal(ByVal sExportPath As String, ByVal BegPeriod As Long, ByVal EndPeriod As Long, ByVal pAvi As CommLib.clsProgress) As Boolean
        On Error GoTo L0
        Dim Account As New Bal  ' Init
        Dim myreader1 As System.IO.FileStream
        ' Index 0 is not used, so months 1 to 12 map to indices 1 to 12.
        Dim mlDebit(12), mlCredit(12) As Double
        Dim myBytes(1019) As Byte ' 定义缓冲区
        Dim BookSize As Integer
        Dim j As Long  '循环变量
        Dim MyGoal As Boolean = False
        Dim unmanagedPointer As System.IntPtr
        Dim mlYE As Double
        Dim strM As String
        Dim ItemID As Long
        Dim i As Long    '期间
        Dim sFile As String = sExportPath & "\Balance.txt"
        Dim mfs As New System.IO.StreamWriter(sFile, False, System.Text.Encoding.Default)
        pAvi.xSetTipText("正在搜索科目余额信息...")

        pAvi.xSetProgressValue(0)
        pAvi.xSetTipText("正在导出科目余额信息...")
        pAvi.xSetProgressValue(1, 0)
        myreader1 = New FileStream(m_Path & "\" & "CW" & "\" & xGetFileNameWOExt(m_Path) & "CWTZ.MIN", FileMode.Open)
        Dim nbytes1 As Integer = myreader1.Read(myBytes, 0, 1020)

        '按科目逐条转换
        While nbytes1 = 1020
            BookSize = Marshal.SizeOf(GetType(Bal))

            unmanagedPointer = Marshal.AllocHGlobal(BookSize)
            Marshal.Copy(myBytes, 0, unmanagedPointer, myBytes.Length)
            Account = CType(Marshal.PtrToStructure(unmanagedPointer, GetType(Bal)), Bal)
            Marshal.FreeHGlobal(unmanagedPointer)

            '过滤无发生的行
            If (Len(xFormat(xTrim(Account.fkm))) > 1) And (xFormat(xTrim(Account.fKMMC)) <> "&") And (xFormat(Account.fBeg1, iDataFormat.iInteger) <> -1) Then
                mlDebit(1) = xFormat(Account.fDebit1, iDataFormat.iDouble)     ' 1 月
                mlDebit(2) = xFormat(Account.fDebit2, iDataFormat.iDouble)     ' 2
                mlDebit(3) = xFormat(Account.fDebit3, iDataFormat.iDouble)     ' 3
                mlDebit(4) = xFormat(Account.fDebit4, iDataFormat.iDouble)     ' 4
                mlDebit(5) = xFormat(Account.fDebit5, iDataFormat.iDouble)     ' 5
                mlDebit(6) = xFormat(Account.fDebit6, iDataFormat.iDouble)     ' 6
                mlDebit(7) = xFormat(Account.fDebit7, iDataFormat.iDouble)     ' 7
                mlDebit(8) = xFormat(Account.fDebit8, iDataFormat.iDouble)     ' 8
                mlDebit(9) = xFormat(Account.fDebit9, iDataFormat.iDouble)     ' 9
                mlDebit(10) = xFormat(Account.fDebit10, iDataFormat.iDouble)    '10
                mlDebit(11) = xFormat(Account.fDebit11, iDataFormat.iDouble)    '11
                mlDebit(12) = xFormat(Account.fDebit12, iDataFormat.iDouble)    '12
                mlCredit(1) = xFormat(Account.fCredit1, iDataFormat.iDouble)    ' 1 月
                mlCredit(2) = xFormat(Account.fCredit2, iDataFormat.iDouble)    ' 2
                mlCredit(3) = xFormat(Account.fCredit3, iDataFormat.iDouble)    ' 3
                mlCredit(4) = xFormat(Account.fCredit4, iDataFormat.iDouble)    ' 4
                mlCredit(5) = xFormat(Account.fCredit5, iDataFormat.iDouble)    ' 5
                mlCredit(6) = xFormat(Account.fCredit6, iDataFormat.iDouble)    ' 6
                mlCredit(7) = xFormat(Account.fCredit7, iDataFormat.iDouble)    ' 7
                mlCredit(8) = xFormat(Account.fCredit8, iDataFormat.iDouble)    ' 8
                mlCredit(9) = xFormat(Account.fCredit9, iDataFormat.iDouble)    ' 9
                mlCredit(10) = xFormat(Account.fCredit10, iDataFormat.iDouble)  '10
                mlCredit(11) = xFormat(Account.fCredit11, iDataFormat.iDouble)  '11
                mlCredit(12) = xFormat(Account.fCredit12, iDataFormat.iDouble)  '12
                If OnIsZZGLBal(mFormInfo) Then
                    For i = BegPeriod To EndPeriod

                        strM = xFormat(xTrim(Account.fkm))
                        strM = strM & vbTab & i

                        ' The opening balance of period i is the year debit minus the year credit
                        ' plus the net movement of months 1 to i-1. For example, with a year
                        ' credit of 100, month 1 debit 20 and credit 50, and i = 2, the result is
                        ' -100 + 20 - 50 = -130. The flip below turns this into 130 because the
                        ' year debit is not positive.
                        mlYE = xFormat(Account.fYDBal, iDataFormat.iDouble) - xFormat(Account.fYCBal, iDataFormat.iDouble)
                        For j = 1 To (i - 1)
                            mlYE = mlYE + mlDebit(j) - mlCredit(j)
                        Next

                        ' The flip depends only on whether the year debit balance is positive, not
                        ' on the sign of the computed balance.
                        mlYE = mlYE * IIf(CDbl(xTrim(xFormat(Account.fYDBal, iDataFormat.iDouble))) > 0, 1, -1)
                        ' Line layout: code, period, balance, zero, period debit, period credit,
                        ' then two zeros; amounts have four decimals.
                        strM = strM & vbTab & xFormat(mlYE, iDataFormat.iDouble, 0, 4)
                        strM = strM & vbTab & 0
                        strM = strM & vbTab & xFormat(mlDebit(i), iDataFormat.iDouble, 0, 4)
                        strM = strM & vbTab & xFormat(mlCredit(i), iDataFormat.iDouble, 0, 4)
                        strM = strM & vbTab & 0
                        strM = strM & vbTab & 0

                        mfs.WriteLine(strM)

                        ItemID = ItemID + 1
                    Next
                Else
                    strM = xFormat(xTrim(Account.fkm))
                    ' This layout puts six empty columns and one more tab between the code and the
                    ' balance, followed by a final "0" column.
                    strM = strM & Replace(Space(6), " ", vbTab)
                    strM = strM & vbTab
                    If BegPeriod = 1 Then
                        ' For period 1 no earlier months exist, so only the year balances count: a
                        ' debit of 500 and a credit of 0 give 500. In this branch the balance is
                        ' appended without xFormat.
                        mlYE = (xFormat(Account.fYDBal, iDataFormat.iDouble) - xFormat(Account.fYCBal, iDataFormat.iDouble)) * IIf(CDbl(xTrim(xFormat(Account.fYDBal, iDataFormat.iDouble))) > 0, 1, -1)
                        strM = strM & mlYE
                    Else
                        mlYE = xFormat(Account.fYDBal, iDataFormat.iDouble) - xFormat(Account.fYCBal, iDataFormat.iDouble)
                        For i = 1 To (BegPeriod - 1)
                            mlYE = mlYE + mlDebit(i) - mlCredit(i)
                        Next

                        mlYE = mlYE * IIf(CDbl(xTrim(xFormat(Account.fYDBal, iDataFormat.iDouble))) > 0, 1, -1)
                        strM = strM & mlYE
                    End If
                    strM = strM & vbTab & "0"
                    mfs.WriteLine(strM)

                    ItemID = ItemID + 1

                End If
                ' In the per-period branch ItemID counts lines rather than accounts, so the tip
                ' appears whenever the line count reaches a multiple of 1000.
                If ItemID Mod 1000 = 0 Then
                    pAvi.xSetTipText("正在导出会计科目余额" + "(" & ItemID & ")...")
                End If
            End If
            If pAvi.xStoped Then
                xWriteLogs(sExportPath, "导出会计科目余额出错: 用户中断导出!", True)
                Exit While
            End If

            nbytes1 = myreader1.Read(myBytes, 0, 1020)

        End While

        ' From here on, errors are ignored, so both files are closed and DoExchange still runs.
        On Error Resume Next

        myreader1.Close()
        myreader1.Dispose()

        mfs.Flush()
        mfs.Close()
        mfs.Dispose()

        DoExchange(sFile)

        xWriteLogs(sExportPath, "导出科目余额记录数: " & ItemID, True)
        MyGoal = True
        Return MyGoal
L0:
        Dim sErr As String = Err.Description
        xWriteLogs(sExportPath, "导出科目余额出错: " & sErr, True)
        MsgBox("导出科目余额出错: " & sErr, MsgBoxStyle.Critical)
        On Error Resume Next

        myreader1.Close()
        myreader1.Dispose()

        mfs.Flush()
        mfs.Close()
        mfs.Dispose()

        DoExchange(sFile)
        Return MyGoal
    End Function

End Class
