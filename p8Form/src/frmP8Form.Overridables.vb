Imports CommLib
Imports CommLib.ModPub
Imports CommLib.DBExpand

Partial Public Class frmP8Form
    Inherits System.Windows.Forms.Form

#Region "供子类重写的方法"

    ''' <summary>
    ''' 加载帐套树：Nothing 清空树；DataTable 每行加一个节点(Tag = DataRow，表名 AcctData)
    ''' </summary>
    Public Overridable Sub OnLoadTree(ByVal vData As Object)
        If IsNothing(vData) Then
            TVItems.Nodes.Clear()
            Exit Sub
        End If
        ' DBExpand.xSQL_FindDB's list: one DataTable (DBname, Name, DataBase), shown as a DataTable.
        If TypeOf vData Is ArrayList AndAlso vData.Count > 0 AndAlso TypeOf vData(0) Is DataTable Then vData = vData(0)
        If TypeOf vData Is ArrayList Then
            ' 帐套列表 (CommLib.clsDBset)：显示 帐套号|单位名称，Tag 为数据文件；导出时取勾选的帐套节点(第 0 层)
            iCompanyLevel = 0
            For Each o As CommLib.clsDBset In CType(vData, ArrayList)
                TVItems.Nodes.Add(New TreeNode(o.zt & "|" & o.info1) With {.Tag = o.db})
            Next
            Exit Sub
        End If
        If Not TypeOf vData Is DataTable Then Exit Sub
        Dim dt As DataTable = CType(vData, DataTable)
        ' OnSelectFristAcct and OnInitDictAcct only take rows of table "AcctData".
        dt.TableName = "AcctData"
        For Each r As DataRow In dt.Rows
            ' The second column is the display name (e.g. Fname, ZtName, cCompName); a
            ' one-column table shows its only column.
            Dim n As New TreeNode(r(IIf(dt.Columns.Count > 1, 1, 0)).ToString)
            n.Tag = r
            TVItems.Nodes.Add(n)
        Next
    End Sub

    ''' <summary>
    ''' 选中帐套节点后调用，子类在此加载年度和期间
    ''' </summary>
    Public Overridable Sub OnLoadTreeItem(ByVal e As System.Windows.Forms.TreeNode)
    End Sub

    ''' <summary>
    ''' 加载年度：(0,0) 清空年度下拉框，否则填入 iStartYear 至 iEndYear 并选中最后一年
    ''' (选中会引发 cobYear_SelectedIndexChanged，从而加载该年的期间)
    ''' </summary>
    Public Overridable Function OnLoadYear(ByVal iStartYear As Integer, ByVal iEndYear As Integer) As Boolean
        cobYear.Items.Clear()
        cobEndYear.Items.Clear()
        cobYear.Text = ""
        cobEndYear.Text = ""
        If iStartYear <= 0 OrElse iEndYear < iStartYear Then Return False
        For i As Integer = iStartYear To iEndYear
            cobYear.Items.Add(CStr(i))
            cobEndYear.Items.Add(CStr(i))
        Next
        cobEndYear.SelectedIndex = cobEndYear.Items.Count - 1
        cobYear.SelectedIndex = cobYear.Items.Count - 1
        Return True
    End Function

    ''' <summary>
    ''' 加载期间：Nothing 清空期间下拉框，否则填入列表并选中第一个和最后一个期间
    ''' (OnTranBatch 在每个年度调用后读取这两个下拉框)
    ''' </summary>
    Public Overridable Function OnLoadPeriod(ByVal arrPeriod As System.Collections.ArrayList) As Boolean
        cobBegPeriod.Items.Clear()
        cobEndPeriod.Items.Clear()
        cobBegPeriod.Text = ""
        cobEndPeriod.Text = ""
        If IsNothing(arrPeriod) OrElse arrPeriod.Count = 0 Then Return False
        For i As Integer = 0 To arrPeriod.Count - 1
            cobBegPeriod.Items.Add(CStr(arrPeriod(i)))
            cobEndPeriod.Items.Add(CStr(arrPeriod(i)))
        Next
        cobBegPeriod.SelectedIndex = 0
        cobEndPeriod.SelectedIndex = cobEndPeriod.Items.Count - 1
        Return True
    End Function

    ''' <summary>
    ''' 表处理：程序中没有调用者，子类重写后以自己的数据库列表调用 MyBase
    ''' </summary>
    Public Overridable Sub OnTranTableProc(ByVal dbname As System.Collections.ArrayList, ByVal v As Object)
    End Sub

    ''' <summary>
    ''' 加载“高级”按钮的下拉项，Nothing 不加
    ''' </summary>
    Public Overridable Sub OnLoadToolControl(ByVal TmpArrItems As System.Collections.ArrayList)
        If IsNothing(TmpArrItems) Then Exit Sub
        btnAdv.ArrItems = TmpArrItems
    End Sub

    ''' <summary>
    ''' “高级”按钮下拉项的点击事件，strShowTxt 为下拉项文字
    ''' </summary>
    Public Overridable Sub OnLoadAdvSet_Event(ByVal strShowTxt As String)
    End Sub

#End Region

    '隐藏“高级”按钮中指定文字的下拉项
    Public Sub setToolHide(ByVal sName As String)
        btnAdv.HideItem(sName)
    End Sub

    Private Sub btnAdv_EventClick(ByVal strShowTxt As String) Handles btnAdv.EventClick
        OnLoadAdvSet_Event(strShowTxt)
    End Sub

    Private Sub btnLinkSet_EventClick(ByVal strShowTxt As String) Handles btnLinkSet.EventClick
        If m_ClsForm Is Nothing OrElse m_ClsForm.eDataBaseType = -1 Then
            MsgBox("请选择数据库类型！", MsgBoxStyle.Exclamation)
            Return
        End If
        Dim data As New frmConn
        data.m_selectDb = m_ClsForm.eDataBaseType
        data.m_ConfigData = ConfigData
        data.ShowDialog()
    End Sub

    Private Sub btnHelp_EventClick(ByVal strShowTxt As String) Handles btnHelp.EventClick
        Dim sFile As String
        Try
            sFile = clsFile.GetParentPath(clsFile.AppPath()) & "\support\help.chm"
            If IO.File.Exists(sFile) Then Process.Start(sFile)
        Catch ex As Exception
            MsgBox("帮助文件未找到 !", MsgBoxStyle.Exclamation, "")
        End Try
    End Sub

    Private Sub btnRemote_EventClick(ByVal strShowTxt As String) Handles btnRemote.EventClick
        Dim sFile As String
        Try
            sFile = xReadSystemProFile(ConfigData, "Tools", "Remote")
            sFile = clsFile.GetParentPath(clsFile.AppPath()) & "\" & sFile
            If IO.File.Exists(sFile) Then Process.Start(sFile)
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "")
        End Try
    End Sub

    '打开 ODBC 数据源管理器，关闭后重新加载数据源列表
    Public Sub OnConfigDSN()
        Dim p As Process = Process.Start("odbcad32.exe")
        If Not IsNothing(p) Then p.WaitForExit()
        OnLoadDSN(m_ClsForm.eDataBaseType, cobServer.Text)
    End Sub

    '从 DLL 中创建窗体，例如 xLoadForm(AppPath() & "\p8Tool.dll", "p8Tool", "frmFileSearch")
    Private Function xLoadForm(ByVal sDllFile As String, ByVal sNameSpace As String, ByVal sFormName As String) As Object
        Return Activator.CreateInstance(clsComm.xCreateObject(sDllFile, sNameSpace, sNameSpace & "." & sFormName))
    End Function

    '从 SQL Anywhere 连接字符串取数据库文件(DBF)、用户(UID)、密码(PWD)
    Private Sub xGetANYParas(ByVal sCon As String, ByRef sPara As String, ByRef sUid As String, ByRef sPwd As String)
        For Each sItem As String In Split(sCon & "", ";")
            Dim iPos As Integer = InStr(sItem, "=")
            If iPos = 0 Then Continue For
            Select Case UCase(Trim(Strings.Left(sItem, iPos - 1)))
                Case "DBF" : sPara = Mid(sItem, iPos + 1)
                Case "UID" : sUid = Mid(sItem, iPos + 1)
                Case "PWD" : sPwd = Mid(sItem, iPos + 1)
            End Select
        Next
    End Sub

#Region "LoadSQL 用到的表名函数"

    '表名加上数据库名(m_DBName)前缀；iType 不为 0 的是年度表，表名后加四位年度
    Private Function fn_TBName(ByVal sTableName As String, Optional ByVal sAliasName As String = "", Optional ByVal iType As Integer = 0) As String
        fn_TBName = Trim(sTableName)
        If iType <> 0 Then fn_TBName &= Format(iCurYear, "0000")
        If m_DBName <> "" Then fn_TBName = m_DBName & "." & fn_TBName
        If sAliasName <> "" Then fn_TBName &= " " & sAliasName
    End Function

    Private Function fn_LCTBName(ByVal sTableName As String, Optional ByVal sAliasName As String = "") As String
        Return fn_TBName(sTableName, sAliasName, 0)
    End Function

    '执行 sSQL(第二列为表名)，把 sPrefix & 表名 追加到 sNewSQL 之后
    Private Sub GetTabName(ByVal sSQL As String, ByRef sNewSQL() As String, ByVal sPrefix As String)
        Try
            Dim p8Cli As New P8Client(m_ClsForm.eDataBaseType)
            p8Cli.ConnectionString = m_GetTableConn
            p8Cli.CommandText = sSQL
            Dim dt As DataTable = p8Cli.GetDataTable
            If IsNothing(dt) Then Exit Sub
            Dim iLast As Integer = UBound(sNewSQL)
            ReDim Preserve sNewSQL(iLast + dt.Rows.Count)
            For i As Integer = 0 To dt.Rows.Count - 1
                sNewSQL(iLast + i + 1) = fn_TBName(sPrefix & CStr(dt.Rows(i)(1)), "", 0)
            Next
        Catch ex As Exception
            Debug.WriteLine(ex.Message)
        End Try
    End Sub

#End Region

End Class
