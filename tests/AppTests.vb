Imports System.Reflection
Imports App
Imports Xunit

''' <summary>
''' App's jobs behind the licence check: AppInit loads the shipped config (and refuses for want of
''' the USB key); the tests then create frmMain with that config, as OnloadApp does.
''' </summary>
Public Class AppTests
    Private Shared ReadOnly ModMain As Type = GetType(frmMain).Assembly.GetType("App.ModMain")
    Private Const NP As BindingFlags = BindingFlags.NonPublic Or BindingFlags.Instance Or BindingFlags.Static

    ''' <summary>Runs App's own AppInit on a fresh config DataSet and returns its result.</summary>
    Private Shared Function AppInit() As String
        ModMain.GetField("fConfigData").SetValue(Nothing, New DataSet)
        Return ModMain.GetMethod("AppInit", NP).Invoke(Nothing, Nothing)
    End Function

    Private Shared ReadOnly Property Config As DataSet
        Get
            Return ModMain.GetField("fConfigData").GetValue(Nothing)
        End Get
    End Property

    ''' <summary>
    ''' Answers the modal windows App opens while it runs: types Reply into an InputBox, and
    ''' closes message boxes (their texts go to Texts) and other forms (to Shown).
    ''' </summary>
    Private Class Dialogs
        Implements IDisposable
        Public Texts As New List(Of String)
        Public Shown As New List(Of Form)
        Public Reply As String = ""
        Private WithEvents mTimer As New Timer With {.Interval = 50, .Enabled = True}

        Private Sub Tick(sender As Object, e As EventArgs) Handles mTimer.Tick
            For Each f As Form In Application.OpenForms.Cast(Of Form).ToList()
                If Not f.Modal OrElse Not f.Visible Then Continue For
                Dim fText = f.GetType.GetField("msgbox_text", NP)
                Dim box = f.Controls.OfType(Of TextBox).FirstOrDefault
                If fText IsNot Nothing Then
                    Texts.Add(fText.GetValue(f))
                ElseIf box IsNot Nothing AndAlso f.GetType Is GetType(Form) Then
                    box.Text = Reply
                Else
                    Shown.Add(f)
                End If
                f.DialogResult = DialogResult.OK
            Next
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            mTimer.Dispose()
        End Sub
    End Class

    ''' <summary>Pumps messages until frmMain's automatic search has finished.</summary>
    Private Shared Sub WaitSearch(f As frmMain)
        Dim t0 = Date.Now
        Do
            Application.DoEvents()
            Threading.Thread.Sleep(20)
        Loop While CBool(GetType(frmMain).GetField("mbSearch", NP).GetValue(f)) AndAlso (Date.Now - t0).TotalSeconds < 120
    End Sub

    ''' <summary>
    ''' Shows frmMain. Its load starts the automatic search, which creates every plug-in form; only
    ''' the search's own test lets it run (the mark of a running search stops it).
    ''' </summary>
    Private Shared Function OpenMain(Optional bSearch As Boolean = False) As frmMain
        ' As on App's UI thread, the search's completion comes back through the WinForms context.
        Threading.SynchronizationContext.SetSynchronizationContext(New WindowsFormsSynchronizationContext)
        Dim f As New frmMain
        Dim fSearch = GetType(frmMain).GetField("mbSearch", NP)
        fSearch.SetValue(f, Not bSearch)
        f.Show()
        If bSearch Then WaitSearch(f) Else fSearch.SetValue(f, False)
        Return f
    End Function

    Private Shared Function Find(Of T As Control)(f As Form, name As String) As T
        Return f.Controls.Find(name, True)(0)
    End Function

    Private Shared Function Items(f As frmMain) As List(Of String)
        Return Find(Of ListView)(f, "LVItem").Items.Cast(Of ListViewItem).Select(Function(i) i.Text).ToList
    End Function

    <Fact>
    Public Sub StartRefusesWithoutKey()
        Assert.StartsWith("请在专用U盘上运行数据采集软件", AppInit())
        Assert.Equal("00", Config.Tables("tMenu").Rows(0)("fID"))
    End Sub

    <Fact>
    Public Sub TreeAndLetterBranchFromMenu()
        AppInit()
        Dim t = Config.Tables("tMenu")
        t.Rows.Add("98", "分类", "", 1, 0, "")
        t.Rows.Add("98001", "北京账务", "98", 2, 1, "None.frmA")
        t.Rows.Add("98002", "账务处理", "98", 2, 1, "None.frmB")
        Using d As New Dialogs
            Dim f = OpenMain()
            Dim tv = Find(Of TreeView)(f, "tvMenu")
            Dim letter = tv.Nodes.Cast(Of TreeNode).Single(Function(n) n.Text = "按首字母")
            Assert.Equal(8, letter.Nodes.Count)
            tv.SelectedNode = tv.Nodes.Cast(Of TreeNode).Single(Function(n) n.Text = "分类")
            Assert.Equal({"北京账务", "账务处理"}, Items(f))
            tv.SelectedNode = letter.Nodes(0)
            Assert.Contains("北京账务", Items(f))
            Assert.DoesNotContain("账务处理", Items(f))
            tv.SelectedNode = letter.Nodes(7)
            Assert.Contains("账务处理", Items(f))
            Assert.DoesNotContain("北京账务", Items(f))
            f.Close()
        End Using
    End Sub

    <Fact>
    Public Sub ManualSearchByKeyword()
        AppInit()
        Dim t = Config.Tables("tMenu")
        t.Rows.Add("98", "分类", "", 1, 0, "")
        t.Rows.Add("98001", "北京账务", "98", 2, 1, "None.frmA")
        Using d As New Dialogs
            Dim f = OpenMain()
            Dim search = GetType(frmMain).GetMethod("SearchManual", NP)
            d.Reply = "账务"
            search.Invoke(f, Nothing)
            Assert.Contains("找到匹配关键字 [账务] 的软件共 1 个!", d.Texts)
            Assert.Equal({"北京账务"}, Items(f))
            d.Reply = "没有"
            search.Invoke(f, Nothing)
            Assert.Contains("未找到匹配关键字 [没有] 的软件!", d.Texts)
            f.Close()
        End Using
    End Sub

    Private Delegate Sub GLogFunc(domain As IntPtr, level As Integer, message As IntPtr, data As IntPtr)
    <Runtime.InteropServices.DllImport("libglib-2.0.so.0")>
    Private Shared Function g_log_set_handler(domain As String, levels As Integer, f As GLogFunc, data As IntPtr) As UInteger
    End Function
    <Runtime.InteropServices.DllImport("libglib-2.0.so.0")>
    Private Shared Sub g_log_remove_handler(domain As String, id As UInteger)
    End Sub

    <Fact>
    Public Sub AutoSearchAddsPluginAndListHits()
        AppInit()
        ' A zt.tmp left over from an earlier run.
        IO.File.WriteAllText(IO.Path.GetTempPath() & "zt.tmp", "")
        ' GLib's warnings (level 16) during the search tell of a corrupted libgdiplus heap.
        Dim iWarn As Integer
        Dim fLog As GLogFunc = Sub(d, l, m, u) iWarn += 1
        Dim iHandler = g_log_set_handler("GLib", 16, fLog, IntPtr.Zero)
        ' C:\as.xml is stored in the exchanged form that App's DoExchange turns back into lines.
        ' Mono looks it up under the literal name "C:\as.xml" in the working folder but opens it with
        ' "\" as a folder separator (MONO_IOMAP), so the list lies in C:/as.xml and the name links to it.
        IO.Directory.CreateDirectory("C:")
        IO.File.WriteAllText("C:/as.xml", "列表软件" & vbTab & "None.frmList" & vbCrLf, Text.Encoding.Default)
        CommLib.clsComm.DoExchange("C:/as.xml")
        Process.Start("ln", "-s C:/as.xml C:\\as.xml").WaitForExit()
        Try
            Using d As New Dialogs
                Dim f = OpenMain(True)
                ' Every plug-in row was searched without ending the search, then the list's hit came.
                Assert.True(Config.Tables("tMenu").Select("fParent = '00'").Any(Function(r) r("fClass") = "None.frmList"), String.Join(" / ", d.Texts))
                Dim tv = Find(Of TreeView)(f, "tvMenu")
                tv.SelectedNode = tv.Nodes.Cast(Of TreeNode).Single(Function(n) "00".Equals(n.Tag))
                Assert.Contains("列表软件", Items(f))
                f.Close()
            End Using
            Assert.Equal(0, iWarn)
        Finally
            g_log_remove_handler("GLib", iHandler)
            GC.KeepAlive(fLog)
            Process.Start("rm", "-r C: C:\\as.xml").WaitForExit()
        End Try
    End Sub

    <Fact>
    Public Sub AutoSearchChangesTheMenuOnTheUIThread()
        AppInit()
        Dim t = Config.Tables("tMenu")
        For Each r As DataRow In t.Select("fIsDetail = 1")
            r.Delete()
        Next
        t.AcceptChanges()
        Dim iThreads As New List(Of Integer)
        AddHandler t.RowDeleted, Sub(s, e) iThreads.Add(Threading.Thread.CurrentThread.ManagedThreadId)
        Using d As New Dialogs
            Dim f = OpenMain()
            ' A hit of an earlier search, which the next search clears.
            t.Rows.Add("0001", "北京账务", "00", 2, 1, "None.frmA")
            t.AcceptChanges()
            GetType(frmMain).GetMethod("SearchAuto", NP).Invoke(f, Nothing)
            WaitSearch(f)
            ' The table is the UI's: the search changes it on the UI thread, not beside it.
            Assert.Equal({Threading.Thread.CurrentThread.ManagedThreadId}, iThreads)
            f.Close()
        End Using
    End Sub

    <Fact>
    Public Sub EveryMenuRowOpensItsCollector()
        AppInit()
        Using d As New Dialogs
            Dim f = OpenMain()
            Dim tv = Find(Of TreeView)(f, "tvMenu")
            Dim lv = Find(Of ListView)(f, "LVItem")
            Dim open = GetType(frmMain).GetMethod("LVItem_DoubleClick", NP)
            Dim bad As New List(Of String)
            For Each r As DataRow In Config.Tables("tMenu").Select("fIsDetail = 1 and not fID like '00%'")
                tv.SelectedNode = tv.Nodes.Cast(Of TreeNode).Single(Function(n) n.Tag = r("fParent"))
                lv.SelectedItems.Clear()
                lv.Items.Cast(Of ListViewItem).Single(Function(i) CType(i.Tag, CommLib.clsMenu).fID = r("fID")).Selected = True
                d.Shown.Clear()
                d.Texts.Clear()
                open.Invoke(f, {Nothing, EventArgs.Empty})
                ' The closed forms' fonts are freed here, not by the finalizer thread while the next form
                ' makes its own: libgdiplus on Mono corrupts its heap when the two overlap.
                GC.Collect()
                GC.WaitForPendingFinalizers()
                Dim sType As String = Split(Split(r("fClass"), "#")(0), "|")(0)
                If Not d.Shown.Any(Function(x) x.GetType.FullName = sType) Then bad.Add(sType & ": [" & String.Join("] [", d.Texts) & "]")
            Next
            Assert.True(bad.Count = 0, String.Join(vbLf, bad))
            f.Close()
        End Using
    End Sub
End Class
