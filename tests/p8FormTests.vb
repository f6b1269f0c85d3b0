Imports System.Reflection
Imports CommLib
Imports p8Form
Imports Xunit

''' <summary>
''' The rules frmP8Form adds to every collector, run through a minimal collector started as App
''' starts one (Activator + OnStart).
''' </summary>
Public Class p8FormTests
    Implements IDisposable
    Private Const NP As BindingFlags = BindingFlags.NonPublic Or BindingFlags.Instance

    ''' <summary>Closes the modal windows a run opens and keeps the message-box texts.</summary>
    Friend Class Dialogs
        Implements IDisposable
        Public Texts As New List(Of String)
        Public Shown As New List(Of String)
        Public Answer As DialogResult = DialogResult.OK
        ' The system a SAP logon dialog (ComStandIn) names.
        Public Logon As String
        Private WithEvents mTimer As New Timer With {.Interval = 50, .Enabled = True}

        Private Sub Tick(sender As Object, e As EventArgs) Handles mTimer.Tick
            For Each f As Form In Application.OpenForms.Cast(Of Form).ToList()
                If Not f.Modal OrElse Not f.Visible Then Continue For
                Dim fText = f.GetType.GetField("msgbox_text", NP)
                If fText IsNot Nothing Then Texts.Add(fText.GetValue(f)) Else Shown.Add(f.GetType.Name)
                For Each c In f.Controls.Find("cobApplicationServer", True)
                    c.Text = Logon
                Next
                f.DialogResult = Answer
            Next
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            mTimer.Dispose()
        End Sub
    End Class

    Private Class NoProgress
        Implements SysProg.IProgress
        Public Sub SetTipText(s As String) Implements SysProg.IProgress.SetTipText
        End Sub
        Public Sub Dispose() Implements SysProg.IProgress.Dispose
        End Sub
        Public Function Stoped() As Boolean Implements SysProg.IProgress.Stoped
            Return False
        End Function
        Public Sub SetProgressValue(m As Integer, c As Integer) Implements SysProg.IProgress.SetProgressValue
        End Sub
        Public Sub SetProgressValue(c As Integer) Implements SysProg.IProgress.SetProgressValue
        End Sub
        Public Sub SetProgressStep(m As Integer, c As Integer) Implements SysProg.IProgress.SetProgressStep
        End Sub
        Public Sub SetProgressStep(c As Integer) Implements SysProg.IProgress.SetProgressStep
        End Sub
        Public Sub SetCaption(s As String) Implements SysProg.IProgress.SetCaption
        End Sub
        Public Sub AddStep() Implements SysProg.IProgress.AddStep
        End Sub
        Public Sub AddProgress() Implements SysProg.IProgress.AddProgress
        End Sub
        Public Function RunTime() As String Implements SysProg.IProgress.RunTime
            Return ""
        End Function
    End Class

    ''' <summary>A collector written as the collector parts write theirs.</summary>
    Public Class TestCollector
        Inherits frmP8Form
        Private mFormInfo As New clsForm
        Public Periods As New ArrayList
        Public Chunks As New List(Of String)

        Public Overrides Sub OnP8Start(ByVal vClsForm As clsForm)
            MyBase.OnP8Start(Nothing)
            mFormInfo.eCollectType = clsComm.eCollectType.DATA_TYPE
            mFormInfo.IntArrExportInfo = New Integer() {clsComm.eExportInfo.iExportInfo_Fin}
            mFormInfo.IntArrDataBaseType = New Integer() {DBExpand.eDataBaseType.eDB_Access}
            mFormInfo.TranPgr = New NoProgress
            MyBase.OnP8Start(mFormInfo)
        End Sub

        Public Overrides Function OnLoadPeriod(ByVal arrPeriod As ArrayList) As Boolean
            MyBase.OnLoadPeriod(Nothing)
            Return MyBase.OnLoadPeriod(Periods)
        End Function

        Public Overrides Function OnMyTranProc() As Boolean
            Chunks.Add(sName)
            IO.File.WriteAllText(IO.Path.Combine(sTmpExportPath, "Period.txt"), iBegPeriod & vbTab & iEndPeriod)
            Return True
        End Function

        Public WriteOnly Property CustName As String
            Set(value As String)
                txtCustName.Text = value
            End Set
        End Property
    End Class

    ''' <summary>Creates a collector as App's LoadP8Form does and starts it.</summary>
    Friend Shared Function Start(t As Type, sFormat As String, sExportPath As String) As Object
        Dim cfg As New DataSet
        Dim tSys = cfg.Tables.Add("tSys")
        For Each c In {"fCate", "fKey", "fValue", "fComment"}
            tSys.Columns.Add(c)
        Next
        Dim m As New clsMenu With {.fID = "9901", .fName = "test", .fClass = t.FullName, .fCollectFormat = sFormat, .fConfigData = cfg}
        Dim f As Object = Activator.CreateInstance(t)
        f.Text = "test"
        f.OnStart("test", sExportPath, "", m)
        ' Shown as App shows it: the export path and the buttons work only on a visible form.
        f.Show()
        Return f
    End Function

    Private mFolder As String = IO.Path.Combine(IO.Path.GetTempPath, "p8FormTests" & Guid.NewGuid.ToString("N"))

    Private Function NewFolder() As String
        IO.Directory.CreateDirectory(mFolder)
        Return mFolder
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        If IO.Directory.Exists(mFolder) Then IO.Directory.Delete(mFolder, True)
    End Sub

    <Theory>
    <InlineData("year", 2019, 2020, 1, 12, "2019|2020")>
    <InlineData("quarter", 2020, 2020, 2, 8, "2020(2-3)|2020(4-6)|2020(7-9)")>
    <InlineData("month", 2020, 2020, 3, 5, "2020(3)|2020(4)|2020(5)")>
    <InlineData("period", 2020, 2020, 4, 6, "2020(4-6)")>
    Public Sub OnTranBatch_ChunksTheExportByCollectFormat(sFormat As String, iBegYear As Integer, iEndYear As Integer, iBeg As Integer, iEnd As Integer, sExpected As String)
        Dim f As TestCollector = Start(GetType(TestCollector), sFormat, NewFolder())
        For i = iBeg To iEnd
            f.Periods.Add(i)
        Next
        f.CustName = "chunk" & sFormat
        f.iBegYear = iBegYear
        f.iEndYear = iEndYear
        f.iBegPeriod = iBeg
        f.iEndPeriod = iEnd
        f.OnTranBatch()
        Assert.Equal(sExpected, String.Join("|", f.Chunks))
        f.Dispose()
    End Sub

    <Fact>
    Public Sub OnTranOne_PacksTheTempFolderIntoTheExportFolder()
        Dim sOut = NewFolder()
        Dim f As TestCollector = Start(GetType(TestCollector), "year", sOut)
        f.Periods.AddRange({1, 2})
        f.CustName = "ABC"
        f.iBegYear = 2021
        f.iEndYear = 2021
        f.OnTranBatch()
        Assert.True(IO.File.Exists(IO.Path.Combine(sOut, "ABC", "2021.dat")))
        Assert.False(IO.Directory.Exists(IO.Path.Combine(IO.Path.GetTempPath, "ABC", "2021")))
        Assert.Contains("导出数据成功!", IO.File.ReadAllText(IO.Path.Combine(sOut, "Export.log"), Text.Encoding.Default))
        f.Dispose()
    End Sub

    <Theory>
    <InlineData("", "x", "请输入单位名称!")>
    <InlineData("ABC", "", "请选择导出数据路径!")>
    <InlineData("ABC", "x", "请选择要导出的帐套!")>
    Public Sub OnCheckInput_RefusesMissingInput(sCust As String, sOut As String, sMessage As String)
        Dim f As TestCollector = Start(GetType(TestCollector), "year", If(sOut = "", "", NewFolder()))
        f.CustName = sCust
        Using d As New Dialogs
            Assert.False(f.OnCheckInput())
            Assert.Equal({sMessage}, d.Texts)
        End Using
        f.Dispose()
    End Sub

    ''' <summary>A collector whose export of a chunk fails with an IO error.</summary>
    Public Class FailingCollector
        Inherits TestCollector
        Public Overrides Function OnMyTranProc() As Boolean
            Throw New IO.IOException("磁盘空间不足")
        End Function
    End Class

    <Fact>
    Public Sub OnTranOne_LogsAnExportThatFails()
        ' The first export into a new export folder.
        Dim sOut = IO.Path.Combine(NewFolder(), "数据导出")
        Dim f As FailingCollector = Start(GetType(FailingCollector), "year", sOut)
        f.Periods.AddRange({1, 2})
        f.CustName = "ABD"
        f.iBegYear = 2021
        f.iEndYear = 2021
        f.OnTranBatch()
        ' No package, and the batch log tells which export failed and why.
        Assert.False(IO.File.Exists(IO.Path.Combine(sOut, "ABD", "2021.dat")))
        Assert.Contains("导出失败 ABD(2021): 磁盘空间不足", IO.File.ReadAllText(IO.Path.Combine(sOut, "Export.log"), Text.Encoding.Default))
        f.Dispose()
    End Sub
End Class
