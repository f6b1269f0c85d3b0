' Defines the option enumerations used by clsExportTran, a record describing the exporting program
' and its source database, and shared helpers that dress up Windows Forms controls from the
' FormFormat section of ModPub.ConfigData. Each form helper reads a setting through
' DBExpand.xReadSystemProFile, tries to load the named image or icon through DBExpand, and falls
' back to an embedded resource when nothing usable comes back. getBackgroundImage caches its
' result in ModPub.imgBackground, so setFormBackgroundImage hands the same image object to every
' control and only the first call reads configuration.
Imports System.Data.Common
Imports System.Data.OleDb
Imports System.Drawing
Imports System.Windows.Forms

Imports System.IO
Partial Public Class clsExportTran
    ''' <summary>
    ''' Per the member comments, chooses whether an export goes out as a file (0) or as a class
    ''' object (1).
    ''' </summary>
    Public Enum eExportType
        iExportType_File = 0 '文件方式
        iExportType_Class = 1 '类方式
    End Enum

    ''' <summary>
    ''' 输出的文件方案
    ''' </summary>
    ''' <remarks></remarks>
    Public Enum eExportFileType
        '总帐部分
        iExportPeriod = 101 '账期
        ''' <summary>
        ''' Codes are grouped by hundreds: 1xx general ledger, 2xx inventory, 301 wages and 4xx
        ''' fixed assets, so the leading digit identifies the module.
        ''' </summary>
        iExportAccount = 104         '科目
        iExportGLBal = 105           '余额
        iExportGLVoucher = 106
        iExportAccount2 = 107
        iExportProject = 108
        iExportProjectType = 109
        iExportGLBalFull = 110
        iExportAccountNoProj = 111
        iExportAccountNoProj2 = 112
        iExportGLVoucherNoProj = 113
        '存货部分
        iExportICCate = 201          '存货分类档案
        iExportICType = 202
        iExportICItem = 203
        iExportICBussType = 204      '存货收发类别
        iExportICStock = 205
        iExportICBal = 206
        iExportICList = 207
        iExportICCate2 = 208
        iExportIC_Buy = 209 '采购数据
        iExportIC_Sale = 210 '销售数据

        '工资
        iExportWage = 301            '工资信息

        '固定资产
        iExportFA_Cate = 401         '资产类别
        iExportFA_ChangeType = 402   '变动方案
        iExportFA_State = 403        '资产状态
        iExportFA_Card = 404         '资产卡片
        '变动记录
        iExportFA_Change = 405
        '折旧信息
        iExportFA_Depreciation = 406

    End Enum

    ''' <summary>
    ''' The values are not contiguous (8 for persons, 99 for other auxiliary items), so stored or
    ''' compared numbers must use these exact values.
    ''' </summary>
    Public Enum eProjectType
        iProjectType_Vender = 1    '供应商
        iProjectType_Supply = 2    '供货商
        iProjectType_Cust = 3      '客户
        iProjectType_Dept = 4      '部门
        iProjectType_Person = 8    '人员
        iProjectType_Other = 99    '其它辅助项
    End Enum

    Public Enum eExportProjectMode
        iExportProjectMode_Normal = 0
        iExportProjectMode_Fixed = 1
        iExportProjectMode_Random = 2
    End Enum
End Class

''' <summary>
''' 导出文件选项
''' </summary>
''' <remarks></remarks>


Public Class clsExportVersion

    ''' <summary>
    ''' Only sAppVersion is filled automatically, by the constructor; the other fields keep their
    ''' defaults until a caller sets them.
    ''' </summary>
    Public sAppVersion As String
    Public sClassName As String
    Public sDllVersion As String
    Public iEncryptType As Long = 0
    Public sEncryptVersion As String = ""
    Public iDataBaseType As CommLib.DBExpand.eDataBaseType
    Public sCWSoftName As String     '诺普，速达
    Public sCollectTime As String    '采集时间
    Public sServerName As String
    Public sClientName As String
    Public sDatebaseName As String
    Public sUser As String
    Public sPWD As String
    Public sConnString As String


    Public Sub New()
        ' If p8App.rsm in the application folder is missing or cannot be loaded as an assembly,
        ' sAppVersion becomes an empty string instead of an error.
        sAppVersion = xGetFileVersion(clsFile.AppPath() & "p8App.rsm")
    End Sub

    Public Function xGetFileVersion(ByVal sFile As String) As String
        Dim sVersion As String = ""
        Try
            Dim assembly1 As System.Reflection.Assembly = System.Reflection.Assembly.LoadFrom(sFile)
            ' An assembly FullName reads "Name, Version=x.y.z.w, Culture=..., PublicKeyToken=...",
            ' so the second comma part is " Version=x.y.z.w" and the text after "=" is the bare
            ' version.
            sVersion = Split(Split(assembly1.FullName, ",")(1), "=")(1)
            xGetFileVersion = sVersion
        Catch ex As Exception
            xGetFileVersion = sVersion
        End Try
    End Function

End Class

Public Class clsFormExpand

    Public Shared Sub setFormBackgroundImage(ByVal ctrlObject As Object)
        For Each ctrl As Control In ctrlObject.Controls
            ' GetType Is compares exact types, so only these five types keep their own background;
            ' subclasses of them and all other controls get the shared image.
            If ctrl.GetType Is GetType(Label) OrElse ctrl.GetType Is GetType(Panel) _
                OrElse ctrl.GetType Is GetType(GroupBox) OrElse ctrl.GetType Is GetType(CheckBox) _
                OrElse ctrl.GetType Is GetType(ToolStrip) Then
            Else
                ctrl.BackgroundImage = clsFormExpand.getBackgroundImage
            End If
            ' Recursion carries the image into nested controls; ctrlObject is late-bound, so any
            ' object with a Controls collection can be passed.
            If ctrlObject.Controls.Count > 0 Then
                For iLoop As Integer = 0 To ctrlObject.Controls.Count - 1
                    setFormBackgroundImage(ctrlObject.Controls.Item(iLoop))
                Next
            End If
        Next
    End Sub

    Public Shared Function getBackgroundImage() As Image
        If Not IsNothing(ModPub.imgBackground) Then
            Return ModPub.imgBackground
        End If

        Dim sFilePath As String = IO.Path.GetTempFileName
        Dim sImageFileName As String = DBExpand.xReadSystemProFile(ModPub.ConfigData, "FormFormat", "image-p8background")

        ' The configured image is written to a temporary file as a bitmap and loaded from there; a
        ' failed save or a missing file falls back to the embedded background.
        If DBExpand.xSaveImage(ModPub.ConfigData, sImageFileName, sFilePath, System.Drawing.Imaging.ImageFormat.Bmp) = False Then
            ModPub.imgBackground = My.Resources.background
        Else
            If IO.File.Exists(sFilePath) Then
                ModPub.imgBackground = Image.FromFile(sFilePath)
            Else
                ModPub.imgBackground = My.Resources.background
            End If
        End If

        Return ModPub.imgBackground
    End Function


    Public Shared Sub setNavigateImage(ByVal ctrlObject As Object)
        Dim sFileName As String = DBExpand.xReadSystemProFile(ModPub.ConfigData, "FormFormat", "image-p8Navigate")
        Dim imgNavigate As Image = DBExpand.xGetImage(ModPub.ConfigData, sFileName)
        If Not IsNothing(imgNavigate) Then
            ctrlObject.BackgroundImage = imgNavigate
        Else
            ctrlObject.BackgroundImage = My.Resources.navigate
        End If
        ctrlObject.BackgroundImageLayout = ImageLayout.Stretch
    End Sub

    Public Shared Sub setBottomPanel(ByVal ctrlObject As Panel)
        Dim sHidePanel As String = DBExpand.xReadSystemProFile(ModPub.ConfigData, "FormFormat", "HidePanel")
        If sHidePanel = "" Then
            Return
        End If
        ' HidePanel lists child control names separated by commas. Each listed child that exists
        ' is hidden and the panel shrinks by its height, so "a,b" with heights 30 and 20 turns a
        ' panel 100 high into 50. Unknown names are ignored.
        Dim vHide() As String = Split(sHidePanel, ",")
        For iLoop As Integer = 0 To vHide.Length - 1
            If ctrlObject.Controls.ContainsKey(vHide(iLoop)) Then
                ctrlObject.Controls(vHide(iLoop)).Visible = False
                ctrlObject.Height = ctrlObject.Height - ctrlObject.Controls(vHide(iLoop)).Height
            End If
        Next
    End Sub

    Public Shared Sub setAppIcon(ByVal ctrlObject As Object)
        Dim sFileName As String = DBExpand.xReadSystemProFile(ModPub.ConfigData, "FormFormat", "image-app")
        Dim icoApp As Icon = DBExpand.xGetIcon(ModPub.ConfigData, sFileName)
        If Not IsNothing(icoApp) Then
            ctrlObject.Icon = icoApp
        Else
            ctrlObject.Icon = My.Resources.APP
        End If
    End Sub

    Public Shared Sub setVerticalString(ByVal ctrlObject As Label)
        Dim sText As String = ctrlObject.Text
        If sText.Length = 0 OrElse sText.Length = 1 Then
            Return
        End If

        Dim iLoop As Integer = 1

        ' A CRLF goes after every character except the last, and each insert adds two characters,
        ' so the next gap is three positions on. For "ABC", inserting at 1 gives length 5 and
        ' inserting at 4 gives length 7, which ends the loop.
        Do While iLoop < sText.Length
            sText = sText.Insert(iLoop, vbCrLf)
            iLoop = iLoop + 3
        Loop
        ctrlObject.Text = sText
    End Sub

    ''' <summary>
    ''' My.Resources is Friend to this assembly, so this exposes its resource manager to other
    ''' assemblies.
    ''' </summary>
    Public Shared Function ResourceManager() As System.Resources.ResourceManager
        Return My.Resources.ResourceManager
    End Function

    Public Shared Function OnIsZZGLBal(ByVal _m_ClsForm As Object) As Boolean
        OnIsZZGLBal = False
        ' Any error, such as the setting coming back as Nothing, jumps to err1 and leaves the
        ' result False; only "Y" in either case returns True.
        On Error GoTo err1
        Dim sZZGL As String = DBExpand.xReadSystemProFile(ModPub.ConfigData, "FormFormat", "ZZGL")
        If sZZGL.ToUpper = "Y" Then
            Return True
        End If
err1:
    End Function

End Class
