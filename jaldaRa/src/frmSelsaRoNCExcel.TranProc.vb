' Exports financial data for a chosen year and period range. OnMyTranProc copies the caller's
' year, periods, path and selection into shared fields, writes the define file through
' mExportClass, then runs one helper per selected file type and finishes with OnExportOK. Each
' helper writes its file to sExportPath, returns False on failure or when pAvi reports a stop, and
' otherwise advances pAvi by one step. iMaxProjectCount is zeroed by the project-type helper and
' read by the project helper.
Imports CommLib.clsComm
Partial Public Class frmSelsaRoNCExcel
    Inherits p8Form.frmP8Form
    '进度条处理
    '当前年
    '起始期间
    '截止期间

    '输出内容
    '项目

    Public Overrides Function OnMyTranProc() As Boolean
        OnMyTranProc = False
        '默认失败

        CurYear = iCurYear
        ' These fields must be set before any export call, because the helpers read CurYear and
        ' sExportPath rather than taking them as parameters.
        BegPeriod = iBegPeriod
        EndPeriod = iEndPeriod
        sExportPath = sTmpExportPath
        iExportInfo = mArrExportInfo


        OnMyTranProc = False


        With pAvi
            .xSetTipText("正在创建主文件...")

        End With

        '单位代码
        m_Table = Format(CurYear, "0000") & Format(xFormat(sID, iDataFormat.iInteger, Nothing, 0), "000")

        ' The period count passed here is EndPeriod - BegPeriod + 1, so periods 3 to 5 give 3.
        If Not Me.mExportClass.xExportDefineFile(m_ClsMenu, sExportPath, mFormInfo.eDataBaseType, iExportInfo, EndPeriod - BegPeriod + 1, CurYear, BegPeriod, EndPeriod, "", 0, 0, "", "") Then
            ' If the define file fails, the run stops before any data file is written or
            ' OnExportOK is called.
            Return False
        End If

        '主题标识
        pAvi.xAddStep()

        ' Without the financial selection, only the define file is produced before OnExportOK.
        If iExportInfo.Contains(eExportInfo.iExportInfo_Fin) Then

            '期间表
            If CheckExportFile(clsExportTran.eExportFileType.iExportPeriod) Then
                OnTranPeriod()
            End If

            If CheckExportFile(clsExportTran.eExportFileType.iExportProjectType) Then
            End If
            '项目
            If CheckExportFile(clsExportTran.eExportFileType.iExportProject) Then
            End If

            If CheckExportFile(clsExportTran.eExportFileType.iExportAccount) Then
                OnTranAccount()
            End If

            If CheckExportFile(clsExportTran.eExportFileType.iExportGLBal) Then
                OnTranGLBal()
            End If
            If CheckExportFile(clsExportTran.eExportFileType.iExportGLVoucher) Then
                OnTranGLVoucher()
            End If

        End If

        '-------------------------------------------------------------------------------------
        Me.mExportClass.OnExportOK()

        Return True

    End Function
    ''' <summary>
    ''' 期间表
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function OnTranPeriod() As Boolean

        OnTranPeriod = False

        Dim iwhere As String = ""

        ' Exports the period table for CurYear with monthly periods; a failure returns False
        ' without advancing the progress step.
        If Not mExportClass.xExportPeriod(sExportPath, ePeriodType.iPeriodMonth, 12, 0, CurYear, pAvi, mFormInfo.MyP8Client) Then
            Exit Function
        End If


        ' A stop requested during the export also returns False and skips the step.
        If pAvi.xStoped Then Exit Function

        pAvi.xAddStep()
        '----------------------------------------------------------------
        Return True

    End Function

    ''' <summary>
    ''' 项目类型
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function OnTranProjectType() As Boolean

        OnTranProjectType = False

        Dim iwhere As String = ""
        ' The project export reads this count, so it is zeroed before the project-type file is
        ' written.
        iMaxProjectCount = 0

        iwhere = ""
        If Not Me.mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportProjectType, mFormInfo.MyP8Client, iwhere, pAvi, False, 1, "") Then
            Exit Function
        End If

        If pAvi.xStoped Then Exit Function

        pAvi.xAddStep()
        '---------------------------------------------------------------------------------------
        Return True

    End Function

    ''' <summary>
    ''' 项目
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function OnTranProject() As Boolean

        OnTranProject = False

        Dim iwhere As String = ""


        iwhere = ""
        ' Passes iMaxProjectCount as it was left by earlier code, unlike the project-type export,
        ' which passes 1.
        If Not Me.mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportProject, mFormInfo.MyP8Client, iwhere, pAvi, False, iMaxProjectCount, "") Then
            Exit Function
        End If

        If pAvi.xStoped Then Exit Function

        pAvi.xAddStep()
        '---------------------------------------------------------------------------------------
        Return True

    End Function

End Class
