' Drives the export of accounting data from this form. OnP8Start configures the form from a
' clsForm: which export-info checkboxes are enabled, one toolbar button per registered database
' type, whether hand collection is visible, and an optional auto search. OnTranBatch splits the
' chosen years into one export per year, quarter, month or custom period, setting the shared
' fields iCurYear, iBegPeriod and iEndPeriod before each OnTranOne call. OnTranOne names the
' export unit, builds a temp folder and runs the overridable OnMyTranProc. Without an external
' export class (m_CureExportClass), it zips the temp folder into a .dat file under the export
' path, records the log and deletes the temp folder. In batch mode, logs collect in Export.log,
' which OnTranBatchOK shows and may follow by persisting the form through SaveForm.
Imports CommLib
Imports CommLib.ModPub
Imports CommLib.DBExpand
Imports CommLib.clsComm
Imports CommLib.clsComm.eCollectType
Imports SysProg

Partial Public Class frmP8Form
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' The setter also writes ExCompanyName so both stay in step, while the getter reads only the
    ''' text box.
    ''' </summary>
    Public Property sCompanyName() As String
        Get
            Return txtCustName.Text
        End Get
        Set(ByVal Value As String)
            txtCustName.Text = Value
            ExCompanyName = Value
        End Set
    End Property

    Public Property AutoCollectVisible() As Boolean
        Get
            Return tsItemAuto.Visible
        End Get
        Set(ByVal Value As Boolean)
            tsItemAuto.Visible = Value
        End Set
    End Property

    Public Property HandCollectVisible() As Boolean
        Get
            Return tsItemhand.Visible
        End Get
        Set(ByVal Value As Boolean)
            tsItemhand.Visible = Value
        End Set
    End Property

    ''' <summary>
    ''' 重写这个方法，来实现自动根据关键字搜索再决定是否自动点击采集账套
    ''' </summary>
    ''' <param name="StartPara">启动符号，例如金蝶则是起始的"|"</param>
    ''' <remarks></remarks>
    Public Overridable Function OnAutoSearch(ByVal StartPara As String) As Boolean
        ' The default returns False, so OnP8Start never triggers btnloadAcct_Click unless a
        ' subclass overrides this.
        Return False
    End Function

    Public Overridable Function OnMyTranProc() As Boolean
        ' The default returns True, so OnTranOne goes straight to packaging and logs success.
        ' Overrides returning False skip both the packaging and the success line, but the log is
        ' still collected and the temp folder deleted.
        Return True
    End Function
    ''' <summary>
    ''' 查找对应的账套信息用的默认实现
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overridable Function OnTranProc() As Boolean '导出全部账套
        ' The base only warns, so a subclass has to override this to do anything.
        MsgBox("必须实现 [OnTranProc] 方法", MsgBoxStyle.Exclamation, "系统提示")
    End Function

    ''' <summary>
    ''' 默认的实现导出一个账套的默认实现
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function OnTranOne() As Boolean '导出一个账套
        ' Returns True only when OnMyTranProc succeeds and, without an external export class,
        ' packaging also succeeds. Any exception is caught and, in batch mode, written to
        ' Export.log instead of propagating into the batch loop.
        Try
            ' Cleared first so the catch handler's log line never shows the name of a previous
            ' export.
            sName = ""
            ' Once the progress object is stopped, every remaining OnTranOne call in a batch
            ' returns False immediately.
            If m_ClsForm.TranPgr Is Nothing OrElse m_ClsForm.TranPgr.Stoped() Then
                Return False
            End If
            ' The name encodes year and periods. For example, Year 2020 gives "2020", Month period
            ' 3 gives "2020(3)", and Quarter or Period 4 to 6 gives "2020(4-6)". The same name
            ' becomes the temp subfolder and the .dat file name.
            If m_CurCollectFormat = clsMenu.eCollectFormat.Year Then
                sName = CStr(iCurYear)
                sTmpExportPath = OnCreateTmpPath(sName)
            ElseIf m_CurCollectFormat = clsMenu.eCollectFormat.Month Then
                sName = CStr(iCurYear) & "(" & CStr(iBegPeriod) & ")"
                sTmpExportPath = OnCreateTmpPath(sName)

            ElseIf m_CurCollectFormat = clsMenu.eCollectFormat.Quarter Then
                sName = CStr(iCurYear) & "(" & CStr(iBegPeriod) & "-" & CStr(iEndPeriod) & ")"
                sTmpExportPath = OnCreateTmpPath(sName)
            ElseIf m_CurCollectFormat = clsMenu.eCollectFormat.Period Then
                sName = CStr(iCurYear) & "(" & CStr(iBegPeriod) & "-" & CStr(iEndPeriod) & ")"
                sTmpExportPath = OnCreateTmpPath(sName)
            End If
            ' OnCreateTmpPath returns an empty string when creating the folder throws.
            If sTmpExportPath = "" Then
                MsgBox("创建临时文件时出错，请确认临时文件磁盘空间是否够用!", MsgBoxStyle.Critical)
                Return False
            End If
            ' Set on m_ClsForm before OnMyTranProc runs, together with the caption below.
            m_ClsForm.sExportFile = sTmpExportPath
            '//根据是否是自动采集，决定导出日志的显示位置

            If m_BatchMode = True Then
                ' With an external export class nothing goes to the export folder's log; its log
                ' stays in the shared temp folder.
                If m_CureExportClass Is Nothing Then
                    clsFile.xWriteLogs(txtExportPath.Text, "开始导出 " & txtCustName.Text & "(" & sName & ")")
                End If
            End If
            ' For example, customer ABC with name 2020(4-6) gives the caption "ABC-2020(4-6)".
            m_ClsForm.sExportCaption = txtCustName.Text & "-" & sName
            If OnMyTranProc() Then
                ' With an external export class, zipping and temp cleanup are left to
                ' OnTranBatchOK, which deletes the folder and calls OnExportComplete.
                If m_CureExportClass Is Nothing Then
                    If OnPackage(sTmpExportPath, sName) = False Then
                        clsFile.xWriteLogs(sTmpExportPath, "导出失败,压缩数据出错!")
                        ' Skips the success log; the log is still appended to the batch log and
                        ' the temp folder is deleted below.
                        GoTo LogAndClean
                    End If
                End If
                clsFile.xWriteLogs(sTmpExportPath, "导出数据成功!")
                OnTranOne = True
            End If
' Reached after success, after a packaging failure, and when OnMyTranProc returns False.
LogAndClean:
            Dim strLogTmp As String
            ' The per-export log lives inside the temp folder, which is deleted further down, so
            ' its text has to be read first.
            strLogTmp = clsFile.xReadLogs(sTmpExportPath)
            If m_BatchMode = True Then
                If m_CureExportClass Is Nothing Then
                    ' A failed first export has not made the export folder yet.
                    System.IO.Directory.CreateDirectory(txtExportPath.Text)
                    ' The text is appended in the system default code page. The bare line break
                    ' written next separates consecutive exports in Export.log.
                    System.IO.File.AppendAllText(txtExportPath.Text & "\Export.log", strLogTmp, System.Text.Encoding.Default)
                    System.IO.File.AppendAllText(txtExportPath.Text & "\Export.log", vbCrLf, System.Text.Encoding.Default)
                End If
            Else
                ' Outside batch mode each export opens its own modal log window and waits until it
                ' is closed.
                m_frmLog = New CommLib.frmLog
                m_frmLog.LoadFile(sTmpExportPath)
                m_frmLog.ShowDialog()
            End If
            ' With an external export class the shared temp folder is kept for OnTranBatchOK.
            If m_CureExportClass Is Nothing Then
                OnDeleteTempFiles(sTmpExportPath)
            End If
        Catch ex As Exception
            Debug.WriteLine(ex.Message)
            ' The inner Try keeps a failure while writing the error log from escaping this
            ' handler.
            If m_BatchMode = True AndAlso m_CureExportClass Is Nothing Then
                Try
                    System.IO.Directory.CreateDirectory(txtExportPath.Text)
                    System.IO.File.AppendAllText(txtExportPath.Text & "\Export.log", "导出失败 " & txtCustName.Text & "(" & sName & "): " & ex.Message & vbCrLf & vbCrLf, System.Text.Encoding.Default)
                Catch ex2 As Exception
                    Debug.WriteLine(ex2.Message)
                End Try
            End If
        End Try
    End Function
    Public Function SaveForm() As Boolean
        ' Only the Period format stores the full form, as a string of "{key:value}," pairs under
        ' the menu ID, e.g. "{server:X},{ip:Y},...,{ExportPath:D:\out}". The last pair has no
        ' trailing comma. CheckAutoSearch later tests whether this entry exists.
        If m_CurCollectFormat = clsMenu.eCollectFormat.Period Then
            Dim sConfigValue As String = ""
            If Not IsNothing(clickTabItem) Then
                sConfigValue += "{collecttype:" & clickTabItem & "},"
            End If
            sConfigValue += "{server:" & cobServer.Text & "},"
            sConfigValue += "{ip:" & txtIP.Text & "},"
            sConfigValue += "{instance:" & txtInstance.Text & "},"
            sConfigValue += "{port:" & txtPort.Text & "},"
            sConfigValue += "{userid:" & txtUID.Text & "},"
            sConfigValue += "{pwd:" & txtPWD.Text & "},"
            ' Stored as 0 when connecting through the server and 1 otherwise.
            sConfigValue += "{connecttype:" & IIf(bolConWithServer = True, 0, 1) & "},"
            ' A new list is created before xGetCheckedNode(TVItems), and its entries are joined
            ' below. For example, nodes a and b give "{checkednode:a#b},".
            checkedNodeName = New ArrayList
            Call xGetCheckedNode(TVItems)
            If checkedNodeName.Count > 0 Then
                sConfigValue += "{checkednode:"
                For i As Integer = 0 To checkedNodeName.Count - 1
                    If i = checkedNodeName.Count - 1 Then
                        sConfigValue += checkedNodeName.Item(i)
                    Else
                        sConfigValue += checkedNodeName.Item(i) & "#"
                    End If
                Next
                sConfigValue += "},"
            End If

            ' Four 1/0 flags in the order Fin#Inv#Wag#FA, e.g. "1#0#0#1" when only the financial
            ' and fixed-asset boxes are checked.
            sConfigValue += "{ExportInfo:" & IIf(chkExportInfo_Fin.Checked = True, 1, 0) & "#" _
                & IIf(chkExportInfo_Inv.Checked = True, 1, 0) & "#" _
                & IIf(chkExportInfo_Wag.Checked = True, 1, 0) & "#" _
                & IIf(chkExportInfo_FA.Checked = True, 1, 0) & "},"
            sConfigValue += "{year:" & cobYear.Text & "#" & cobEndYear.Text & "},"
            sConfigValue += "{period:" & cobBegPeriod.Text & "#" & cobEndPeriod.Text & "},"
            sConfigValue += "{CustName:" & txtCustName.Text & "},"
            sConfigValue += "{ExportPath:" & txtExportPath.Text & "}"
            xSetSystemProFile(ConfigData, "FormFormat", m_ClsMenu.fID, sConfigValue)
            xSetSystemProFile(ConfigData, "FormFormat", "CollectFormat", "Period")
        End If
        ' The combo text decides the stored CollectFormat and can overwrite the "Period" written
        ' above. Text matching none of the four leaves the earlier value.
        If cobCollectType.Text = "按年" Then
            xSetSystemProFile(ConfigData, "FormFormat", "CollectFormat", "Year")
        ElseIf cobCollectType.Text = "按季" Then
            xSetSystemProFile(ConfigData, "FormFormat", "CollectFormat", "Quarter")
        ElseIf cobCollectType.Text = "按月" Then
            xSetSystemProFile(ConfigData, "FormFormat", "CollectFormat", "Month")
        ElseIf cobCollectType.Text = "指定期间" Then
            xSetSystemProFile(ConfigData, "FormFormat", "CollectFormat", "Period")
        End If
        ' The whole ConfigData is encrypted and written to the config file every time SaveForm
        ' runs.
        clsEncrypt.EncrptData(ConfigData, clsFile.ConfigPath())
    End Function

    ''' <summary>
    ''' 导出批量成功时的事件处理程序
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function OnTranBatchOK() As Boolean
        Try
            If m_ClsForm IsNot Nothing AndAlso m_ClsForm.TranPgr IsNot Nothing Then
                ' Only a progress object whose runtime type name equals clsProgress is disposed.
                ' The comparison uses the type name alone.
                If m_ClsForm.TranPgr.GetType.Name = GetType(clsProgress).Name Then '(要关闭掉进度，否则根据 _tranpgr 是否已经Stoped来判断)
                    m_ClsForm.TranPgr.Dispose()
                End If
            End If
            ' Brings this form forward before the modal log window opens over it.
            Activate()
            m_frmLog = New CommLib.frmLog
            ' With an external export class the log is in the shared temp folder. Otherwise it is
            ' Export.log in the export folder, built up by OnTranOne.
            If IsNothing(m_CureExportClass) = False Then
                m_frmLog.LoadFile(sTmpExportPath)
            Else
                m_frmLog.LoadFile(txtExportPath.Text)
            End If
            '//显示导出日志
            m_frmLog.ShowDialog()
            '//保存相应的配置项
            If bIsSaveConfig = "Y" Then
                SaveForm()
            End If
            ' The temp folder is deleted before OnExportComplete is raised.
            If Not IsNothing(m_CureExportClass) Then
                OnDeleteTempFiles(sTmpExportPath)
                m_CureExportClass.OnExportComplete() '导出成功
            End If
        Catch ex As Exception
            Debug.WriteLine(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' 默认的批量导出实现
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function OnTranBatch() As Boolean
        ' Re-armed so OnSetPath can pick a free customer folder name once for this batch.
        bolCheckPathIsSame = True
        If m_CurCollectFormat = clsMenu.eCollectFormat.Year Then
            ' For each year, OnLoadPeriod reloads the period combos and the year's begin-to-end
            ' range becomes one export. A year whose begin or end period converts to 0 is skipped.
            For i As Integer = iBegYear To iEndYear
                iCurYear = i
                m_ClsForm.iBegYear = iCurYear
                OnLoadPeriod(Nothing)
                iBegPeriod = xFormat(cobBegPeriod.Text, clsComm.iDataFormat.iInteger)
                iEndPeriod = xFormat(cobEndPeriod.Text, clsComm.iDataFormat.iInteger)
                If iBegPeriod <> 0 AndAlso iEndPeriod <> 0 Then
                    OnTranOne()
                End If
            Next
        ElseIf m_CurCollectFormat = clsMenu.eCollectFormat.Quarter Then
            Dim iBegP As Integer, iEndP As Integer
            For i As Integer = iBegYear To iEndYear
                iCurYear = i
                m_ClsForm.iBegYear = iCurYear
                OnLoadPeriod(Nothing)
                iBegP = xFormat(cobBegPeriod.Text, clsComm.iDataFormat.iInteger)
                iEndP = xFormat(cobEndPeriod.Text, clsComm.iDataFormat.iInteger)
                If iBegP <> 0 AndAlso iEndP <> 0 Then
                    ' iLastEC holds the last quarter end already exported, so each quarter is
                    ' exported once, starting at the first selected period inside it. For periods
                    ' 2 to 11, the exports are 2-3, 4-6, 7-9 and 10-12. The last export still ends
                    ' at 12, because the end is fixed per quarter.
                    Dim iLastEC As Integer = -1
                    For ii As Integer = iBegP To iEndP
                        If ii < 4 AndAlso ii > iLastEC Then
                            iBegPeriod = ii
                            iEndPeriod = 3
                            OnTranOne()
                            iLastEC = 3
                        End If
                        If ii < 7 AndAlso ii > iLastEC Then
                            iBegPeriod = ii
                            iEndPeriod = 6
                            OnTranOne()
                            iLastEC = 6
                        End If
                        If ii < 10 AndAlso ii > iLastEC Then
                            iBegPeriod = ii
                            iEndPeriod = 9
                            OnTranOne()
                            iLastEC = 9
                        End If
                        If ii < 13 AndAlso ii > iLastEC Then
                            iBegPeriod = ii
                            iEndPeriod = 12
                            OnTranOne()
                            iLastEC = 12
                        End If
                    Next
                End If
            Next
        ElseIf m_CurCollectFormat = clsMenu.eCollectFormat.Month Then
            Dim iBegP As Integer, iEndP As Integer
            For i As Integer = iBegYear To iEndYear
                iCurYear = i
                m_ClsForm.iBegYear = iCurYear
                OnLoadPeriod(Nothing)
                iBegP = xFormat(cobBegPeriod.Text, clsComm.iDataFormat.iInteger)
                iEndP = xFormat(cobEndPeriod.Text, clsComm.iDataFormat.iInteger)
                ' One export per month, with begin and end period equal.
                For j As Integer = iBegP To iEndP
                    iBegPeriod = j
                    iEndPeriod = j
                    OnTranOne()
                Next
            Next
        ElseIf m_CurCollectFormat = clsMenu.eCollectFormat.Period Then
            ' A single export for the first year only, using whatever iBegPeriod and iEndPeriod
            ' already hold.
            iCurYear = iBegYear
            '(注意，对于多年多期间的批量采集格式，需要在设置好相应的年份前期间后期间下拉中的值)
            iBegPeriod = iBegPeriod
            iEndPeriod = iEndPeriod
            OnTranOne()
        End If
    End Function
    Private Sub OnSetPath()
        ' Any error jumps to Exits, leaving bolCheckPathIsSame True so a later call tries again.
        On Error GoTo Exits
        ' Acts only while the flag is set and mDictAcct does not hold exactly one entry.
        If Not (bolCheckPathIsSame AndAlso mDictAcct.Count <> 1) Then
            Exit Sub
        End If
        Dim iTmpInt As Integer
        Dim checkPath As String
        Dim sTmpCustName As String
        sTmpCustName = txtCustName.Text
        checkPath = String.Concat(txtExportPath.Text, "\", sTmpCustName)
        ' Appends a counter until the folder name is free. If "ABC" and "ABC(1)" exist, the name
        ' becomes "ABC(2)". The text box itself changes, so later captions, temp paths and zip
        ' paths use the new name.
        While System.IO.Directory.Exists(checkPath) = True
            iTmpInt += 1
            txtCustName.Text = sTmpCustName & "(" & CStr(iTmpInt) & ")"
            checkPath = String.Concat(txtExportPath.Text, "\", txtCustName.Text)
        End While
        ' Cleared so the rest of the batch keeps writing into the folder chosen here.
        bolCheckPathIsSame = False
        Exit Sub
Exits:
    End Sub
    Private Function OnCreateZipPath() As String

        Dim strTmp As String
        ' An empty result makes OnGetZipFileName and OnPackage fail. That happens when the export
        ' path box is hidden or an exception is swallowed.
        OnCreateZipPath = ""
        Call OnSetPath()
        Try
            If txtExportPath.Visible = False Then
                OnCreateZipPath = ""
                Exit Function
            End If
            ' With the customer name hidden, the zip goes directly into the export path.
            If txtCustName.Visible = False Then
                strTmp = txtExportPath.Text
            Else
                strTmp = txtExportPath.Text & "\" & txtCustName.Text
            End If
            If System.IO.Directory.Exists(strTmp) = False Then
                clsFile.xCreateDir(strTmp)
            End If
            OnCreateZipPath = strTmp
        Catch ex As Exception
            Debug.WriteLine(ex.Message)
        End Try
    End Function

    Private Function OnGetZipFileName(ByVal sYear As String) As String
        Dim sTmp As String
        OnGetZipFileName = ""
        sTmp = OnCreateZipPath()
        If sTmp = "" Then
            Exit Function
        Else
            ' For example, D:\out, ABC and 2020(4-6) give "D:\out\ABC\2020(4-6).dat".
            OnGetZipFileName = sTmp & "\" & sYear & ".dat"

        End If
    End Function
    Private Function OnPackage(ByVal mExportPath As String, ByVal sYear As String) As Boolean
        OnPackage = False
        Dim strDir As String
        Dim zipfilename As String
        Try
            strDir = mExportPath
            zipfilename = OnGetZipFileName(sYear)
            If zipfilename = "" Then
                Exit Function
            End If
            ' The archive list is the top-level files followed by the subfolders of the temp
            ' folder, with strDir passed as the base path for entries.
            Dim files() As String = System.IO.Directory.GetFiles(mExportPath)
            Dim dirs() As String = System.IO.Directory.GetDirectories(mExportPath)
            Dim CompressList(files.Length + dirs.Length - 1) As String
            Array.Copy(files, 0, CompressList, 0, files.Length)
            Array.Copy(dirs, 0, CompressList, files.Length, dirs.Length)
            ' Deleting an existing file first means the .dat holds only this export.
            If System.IO.File.Exists(zipfilename) Then System.IO.File.Delete(zipfilename) '(如果存在重名的则先删除掉)
            OnPackage = clsCompress.CompressZip(zipfilename, CompressList, strDir, "SuperStar", False) '(压缩后进行加密)
        Catch ex As Exception
            ' Any exception leaves the result False, which OnTranOne logs as a compression
            ' failure.
            Debug.WriteLine(ex.Message)
        End Try
    End Function

    '删除指定目录下的子目录和文件
    Public Function OnDeleteTempFiles(ByVal vPath As String) As Boolean
        Try
            ' Removes the folder and everything in it. A missing folder does nothing, and errors
            ' are only written to debug output.
            If System.IO.Directory.Exists(vPath) = True Then
                System.IO.Directory.Delete(vPath, True)
            End If
        Catch ex As Exception
            Debug.WriteLine(ex.Message)
        End Try
    End Function

    Public Function OnCreateTmpPath(ByVal sFileName As String) As String
        Dim strTmpPath As String
        OnCreateTmpPath = ""
        Try
            ' With an external export class every export shares one fixed "sbsystem" folder under
            ' the temp path, whatever sFileName is. Otherwise each export gets temp\customer\name.
            If IsNothing(m_CureExportClass) = False Then
                strTmpPath = System.IO.Path.GetTempPath & "\sbsystem"
            Else
                strTmpPath = System.IO.Path.GetTempPath & txtCustName.Text & "\" & sFileName
            End If
            If System.IO.Directory.Exists(strTmpPath) = False Then
                Call clsFile.xCreateDir(strTmpPath)
            End If
            OnCreateTmpPath = strTmpPath
        Catch ex As Exception
            Debug.WriteLine(ex.Message)
            OnCreateTmpPath = ""
        End Try

    End Function

    Public Overridable Function OnP8Search() As ArrayList
        ' The default returns an empty list.
        OnP8Search = New ArrayList
    End Function

    Public Sub initChkExportInfo(ByVal TmpArr() As Integer)
        ' A null or empty array leaves all four checkboxes unchanged.
        If IsNothing(TmpArr) OrElse TmpArr.Length = 0 Then
            Exit Sub
        End If
        ' Each checkbox is enabled when its code is in TmpArr. Otherwise it is disabled and
        ' unchecked, so SaveForm records 0 for it.
        If Array.IndexOf(TmpArr, CInt(eExportInfo.iExportInfo_Fin)) > -1 Then
            Me.chkExportInfo_Fin.Enabled = True
        Else
            Me.chkExportInfo_Fin.Enabled = False
            Me.chkExportInfo_Fin.Checked = False
        End If
        If Array.IndexOf(TmpArr, CInt(eExportInfo.iExportInfo_FA)) > -1 Then
            Me.chkExportInfo_FA.Enabled = True
        Else
            Me.chkExportInfo_FA.Enabled = False
            Me.chkExportInfo_FA.Checked = False
        End If
        If Array.IndexOf(TmpArr, CInt(eExportInfo.iExportInfo_Inv)) > -1 Then
            Me.chkExportInfo_Inv.Enabled = True
        Else
            Me.chkExportInfo_Inv.Enabled = False
            Me.chkExportInfo_Inv.Checked = False
        End If
        If Array.IndexOf(TmpArr, CInt(eExportInfo.iExportInfo_Wag)) > -1 Then
            Me.chkExportInfo_Wag.Enabled = True
        Else
            Me.chkExportInfo_Wag.Enabled = False
            Me.chkExportInfo_Wag.Checked = False
        End If
    End Sub

    Public Overridable Sub OnP8Start(ByVal vClsForm As clsForm)
        ' Stored before the null check, so m_ClsForm can end up Nothing when the method exits
        ' early.
        Me.m_ClsForm = vClsForm
        If IsNothing(vClsForm) Then
            Exit Sub
        End If

        '根据前面的配置区，预先设置需要导出哪些信息
        Dim intTmpArr() As Integer = vClsForm.IntArrExportInfo
        ' Unlike initChkExportInfo, this step only enables boxes and never disables or unchecks
        ' them.
        If Not IsNothing(intTmpArr) AndAlso intTmpArr.Length <> 0 Then
            If Array.IndexOf(intTmpArr, CInt(eExportInfo.iExportInfo_Fin)) > -1 Then
                Me.chkExportInfo_Fin.Enabled = True
            End If
            If Array.IndexOf(intTmpArr, CInt(eExportInfo.iExportInfo_FA)) > -1 Then
                Me.chkExportInfo_FA.Enabled = True
            End If
            If Array.IndexOf(intTmpArr, CInt(eExportInfo.iExportInfo_Inv)) > -1 Then
                Me.chkExportInfo_Inv.Enabled = True
            End If
            If Array.IndexOf(intTmpArr, CInt(eExportInfo.iExportInfo_Wag)) > -1 Then
                Me.chkExportInfo_Wag.Enabled = True
            End If
        End If
        '//根据文件类型初始化可以导出的类别
        mclsExportFileType = New clsExportFileType(m_ClsForm)
        mclsExportFileType.SetExportInfo(gbExport)
        '//根据实例文件类型注册可以导出的类别
        m_ClsForm.mCanExportFileType = mclsExportFileType.mArrExportFileType

        '//根据注册的可选数据库，判断是采用何种格式进行收集的，此设置覆盖前设置的表单配置(Purpose：为了兼容)
        intTmpArr = vClsForm.IntArrDataBaseType
        ' Adds one toolbar button per database type, named "tsItem" plus its display name, with
        ' the type as Tag. Each button is also registered in m_CtrlItemHas under its text. The
        ' name is used below to look a button up.
        If Not IsNothing(intTmpArr) AndAlso intTmpArr.Length <> 0 Then
            For m As Integer = 0 To intTmpArr.Length - 1
                Dim tsbtn As New ToolStripButton
                tsbtn.Text = xGetDatabaseTypeName(intTmpArr(m))
                tsbtn.Name = "tsItem" & tsbtn.Text
                tsbtn.Tag = CType(intTmpArr(m), CommLib.DBExpand.eDataBaseType)
                tsbtn.Padding = New System.Windows.Forms.Padding(5)
                tsbtn.CheckState = System.Windows.Forms.CheckState.Indeterminate
                tsbtn.Checked = False
                tsbtn.Visible = True
                tsTab.Items.Add(tsbtn)
                m_CtrlItemHas.Add(tsbtn, tsbtn.Text)
            Next
            ' With a single database type, that type is fixed on vClsForm and its button is hidden
            ' for Year and Quarters collection.
            If intTmpArr.Length = 1 Then
                vClsForm.eDataBaseType = intTmpArr(0)
                If vClsForm.eCollectType = clsComm.eCollectType.AccountFormat_Year OrElse vClsForm.eCollectType = clsComm.eCollectType.AccountFormat_Quarters Then
                    tsTab.Items("tsItem" & xGetDatabaseTypeName(intTmpArr(0))).Visible = False
                End If
            End If
        End If

        ' Hand collection is shown for Year and Quarters and hidden for the other three listed
        ' types. Any other value leaves its visibility unchanged.
        Select Case vClsForm.eCollectType
            Case eCollectType.AccountFormat_Year
                tsItemhand.Visible = True
            Case eCollectType.AccountFormat_YearPeriod
                tsItemhand.Visible = False
            Case eCollectType.AccountFormat_Quarters
                tsItemhand.Visible = True
            Case eCollectType.AccountFormat_Month
                tsItemhand.Visible = False
            Case eCollectType.AccountFormat_MultiYearPeriod
                tsItemhand.Visible = False
        End Select
        m_ClsForm.eCollectType = vClsForm.eCollectType
        ' Invoked with no sender so the tab state matching the collect type is applied once at
        ' start.
        tsTab_ItemClicked(Nothing, Nothing)
        Call initserverbtn()

        Dim arrClass() As String
        ' Takes the text after the first "|" of fClass, e.g. "A|B|C" gives "B|C". Without a "|"
        ' the text is empty.
        arrClass = Split(m_ClsMenu.fClass, "|")
        Dim sClsType As String = "", iStart As Integer
        If arrClass.Length > 1 Then
            iStart = InStr(1, m_ClsMenu.fClass, "|")
            sClsType = Mid(m_ClsMenu.fClass, iStart + 1)
        Else
            sClsType = ""
        End If

        If Me.CheckAutoSearch Then '自动搜索连接的账套
            '兼容老的OnP8Start重写了OnAutoSearch的子类不会自动递归匹配账套
            If OnAutoSearch(sClsType) Then
                btnloadAcct_Click(Nothing, Nothing)
            End If
        End If
        ' Read here so OnTranBatchOK can decide whether to call SaveForm.
        bIsSaveConfig = xReadSystemProFile(ConfigData, "FormFormat", "IsSaveConfig")

        ' Created last, after m_ClsForm has its collect type, database type and export file types.
        mExportClass = New clsExportTran(m_ClsForm, m_CureExportClass)
    End Sub
    Private Function CheckAutoSearch() As Boolean
        ' Returns False only when a saved form entry exists for this menu ID and the current
        ' format is Period. Errors leave it True, so the auto search runs.
        CheckAutoSearch = True
        Try
            Dim sConfigValue As String = xReadSystemProFile(ConfigData, "FormFormat", m_ClsMenu.fID)
            If sConfigValue = "" OrElse m_CurCollectFormat <> clsMenu.eCollectFormat.Period Then Exit Function
            CheckAutoSearch = False
        Catch ex As Exception

        End Try
    End Function
End Class
