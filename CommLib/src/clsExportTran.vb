Option Strict Off
Option Explicit On

Imports System.Text

Partial Public Class clsExportTran
    Private m_ClsForm As Object
    Private m_ExportPath As String
    Private Const m_iMaxProjects As Integer = 6
    Private m_ExportClass As Object
    Dim mSupportPgr As Boolean 'EXP是否支持收发程序
    Public m_ExportType As eExportType
    Private m_ExportFileName As String
    Private m_ExportStream As System.IO.StreamWriter
    Private m_ExportCaption As String

    Public Sub OnReferenceExportClass(ByVal pClass As Object)
        On Error GoTo Err_Handle
        m_ExportClass = pClass
        m_ExportType = eExportType.iExportType_Class
        Exit Sub
        Err_Handle:
        Exit Sub
    End Sub
    Public Sub OnReleaseExportClass()
        On Error GoTo Err_Handle
        m_ExportClass = Nothing
        m_ExportType = eExportType.iExportType_File
        Exit Sub
        Err_Handle:
        Exit Sub
    End Sub
    Public Function xExportDefineFile(ByVal CurMenu As clsMenu, ByVal sPath As String, ByVal iDBType As DBExpand.eDataBaseType,
                                      ByVal mIntArrExportInfo As ArrayList, ByVal PeriodCount As Integer, ByVal AcctYear As Integer, ByVal BegPeriod As Integer, ByVal EndPeriod As Integer,
                                      Optional ByVal strSeperator As String = "", Optional ByVal iAcctType As Long = 0,
                                      Optional ByVal iICCateType As Long = 0, Optional ByVal strICCateSeperator As String = "", Optional ByVal var As Object = "") As Boolean
        On Error GoTo ErrCallBack
        xExportDefineFile = False
        Dim tStr As String = ""
        Dim tFileName As String
        Dim s As String
        Dim mWriter As System.IO.StreamWriter
        Dim outTmp As Object

        '初始化m_ExportVersion
        m_ExportVersion.sCollectTime = Format(Now, "G")
        m_ExportVersion.sClassName = CurMenu.fClass
        m_ExportVersion.sCWSoftName = CurMenu.fName
        m_ExportVersion.sClientName = System.Net.Dns.GetHostName()
        '取类版本(校验取到的类是否合法)
        tFileName = Left(m_ExportVersion.sClassName, InStr(1, m_ExportVersion.sClassName, ".", CompareMethod.Binary) - 1)
        tFileName = clsFile.AppPath() & tFileName & ".dll"
        If System.IO.File.Exists(tFileName) Then
            m_ExportVersion.sDllVersion = clsComm.xGetFileVersion(tFileName, True)
        End If
        m_ExportVersion.iDataBaseType = iDBType

        m_ExportPath = sPath '设置导出路径(可用于日志)
        If m_ExportType = eExportType.iExportType_Class Then
            outTmp = New Object(11) {}
            outTmp(0) = "科目代码方式=" & iAcctType
            outTmp(1) = "存货类别代码方式=" & iICCateType
            outTmp(2) = "会计期数=" & PeriodCount
            outTmp(3) = "账套年度=" & AcctYear
            outTmp(4) = "启用期间=" & BegPeriod
            outTmp(5) = "截止期间=" & EndPeriod
            outTmp(6) = "科目分割符号=" & strSeperator
            outTmp(7) = "存货类别代码分割符号=" & strICCateSeperator
            outTmp(8) = "导出路径=" & ExExportPath
            outTmp(9) = "单位名称=" & ExCompanyName
            outTmp(10) = "财务软件名称=" & Replace(m_ExportVersion.sCWSoftName, vbCrLf, "")
            outTmp(11) = "采集时间=" & IIf(IsDate(m_ExportVersion.sCollectTime), m_ExportVersion.sCollectTime, "")

            s = m_ExportClass.OnExportDefine6(outTmp)

            If s <> String.Empty Then
                clsFile.xWriteLogs(sPath, s, True)
                Exit Function
            End If

        ElseIf m_ExportType = eExportType.iExportType_File Then
            sPath = sPath.Replace(vbCr, " ") : sPath = sPath.Replace(vbLf, " ")
            sPath = sPath.Replace(Chr(28), " ") : sPath = sPath.Replace(Chr(26), " ")
            sPath = sPath.Replace("'", " ") : sPath = sPath.Replace(Chr(34), " ")
            sPath = sPath.Replace(vbTab, " ") : sPath = sPath.Replace(vbNullChar, " ")
            sPath = Trim(sPath)
            tFileName = sPath & "\MainDefine.txt"
            mWriter = New System.IO.StreamWriter(tFileName, False, System.Text.Encoding.Default)

            tStr = "[版本]" : mWriter.WriteLine(tStr)
            tStr = "采集版本=" & m_ExportVersion.sAppVersion : mWriter.WriteLine(tStr)
            tStr = "类名称=" & m_ExportVersion.sClassName : mWriter.WriteLine(tStr)
            tStr = "类版本=" & m_ExportVersion.sDllVersion : mWriter.WriteLine(tStr)
            tStr = "数据库类型=" & DBExpand.xGetDatabaseTypeName(m_ExportVersion.iDataBaseType) : mWriter.WriteLine(tStr)
            tStr = "加密方式=" & m_ExportVersion.iEncryptType : mWriter.WriteLine(tStr)
            tStr = "加密版本=" & m_ExportVersion.sEncryptVersion : mWriter.WriteLine(tStr)
            tStr = "财务软件名称=" & Replace(m_ExportVersion.sCWSoftName, vbCrLf, "") : mWriter.WriteLine(tStr)
            tStr = "服务器=" & m_ExportVersion.sServerName : mWriter.WriteLine(tStr)
            tStr = "采集客户端=" & m_ExportVersion.sClientName : mWriter.WriteLine(tStr)
            tStr = "数据库名称=" & m_ExportVersion.sDatebaseName : mWriter.WriteLine(tStr)
            tStr = "用户名=" & m_ExportVersion.sUser : mWriter.WriteLine(tStr)
            tStr = "密码=" & m_ExportVersion.sPWD : mWriter.WriteLine(tStr)
            tStr = "连接字符串=" & m_ExportVersion.sConnString : mWriter.WriteLine(tStr)
            tStr = "采集时间=" & m_ExportVersion.sCollectTime : mWriter.WriteLine(tStr)

            tStr = "[类型]" : mWriter.WriteLine(tStr)
            If mIntArrExportInfo.Contains(clsComm.eExportInfo.iExportInfo_Fin) Then
                tStr = "财务标志=1" : mWriter.WriteLine(tStr)
            Else
                tStr = "财务标志=0" : mWriter.WriteLine(tStr)
            End If
            If mIntArrExportInfo.Contains(clsComm.eExportInfo.iExportInfo_Inv) Then
                tStr = "存货标志=1" : mWriter.WriteLine(tStr)
            Else
                tStr = "存货标志=0" : mWriter.WriteLine(tStr)
            End If
            If mIntArrExportInfo.Contains(clsComm.eExportInfo.iExportInfo_Wag) Then
                tStr = "工资标志=1" : mWriter.WriteLine(tStr)
            Else
                tStr = "工资标志=0" : mWriter.WriteLine(tStr)
            End If
            If mIntArrExportInfo.Contains(clsComm.eExportInfo.iExportInfo_FA) Then
                tStr = "固定资产标志=1" : mWriter.WriteLine(tStr)
            Else
                tStr = "固定资产标志=0" : mWriter.WriteLine(tStr)
            End If
            tStr = "科目代码方式=" & iAcctType : mWriter.WriteLine(tStr)
            tStr = "存货类别代码方式=" & iICCateType : mWriter.WriteLine(tStr)

            tStr = "[文件]" : mWriter.WriteLine(tStr)
            If mIntArrExportInfo.Contains(clsComm.eExportInfo.iExportInfo_Fin) Then
                tStr = "财务主文件=FinDefine.txt" : mWriter.WriteLine(tStr)
            Else
                tStr = "财务主文件=" : mWriter.WriteLine(tStr)
            End If
            If mIntArrExportInfo.Contains(clsComm.eExportInfo.iExportInfo_Inv) Then
                tStr = "存货主文件=InvDefine.txt" : mWriter.WriteLine(tStr)
            Else
                tStr = "存货主文件=" : mWriter.WriteLine(tStr)
            End If
            If mIntArrExportInfo.Contains(clsComm.eExportInfo.iExportInfo_Wag) Then
                tStr = "工资主文件=WagDefine.txt" : mWriter.WriteLine(tStr)
            Else
                tStr = "工资主文件=" : mWriter.WriteLine(tStr)
            End If
            If mIntArrExportInfo.Contains(clsComm.eExportInfo.iExportInfo_FA) Then
                tStr = "固定资产主文件=FADefine.txt" : mWriter.WriteLine(tStr)
            Else
                tStr = "固定资产主文件=" : mWriter.WriteLine(tStr)
            End If

            tStr = "[账套]" : mWriter.WriteLine(tStr)
            tStr = "会计期数=" & PeriodCount : mWriter.WriteLine(tStr)
            tStr = "账套年度=" & AcctYear : mWriter.WriteLine(tStr)
            tStr = "启用期间=" & BegPeriod : mWriter.WriteLine(tStr)
            tStr = "截止期间=" & EndPeriod : mWriter.WriteLine(tStr)
            tStr = "科目分割符号=" & strSeperator : mWriter.WriteLine(tStr)
            tStr = "存货类别代码分割符号=" & strICCateSeperator : mWriter.WriteLine(tStr)
            mWriter.Flush()
            mWriter.Close()

            clsComm.DoExchange(tFileName)

            '财务部分
            If mIntArrExportInfo.Contains(clsComm.eExportInfo.iExportInfo_Fin) Then
                tFileName = sPath & "\FinDefine.txt"
                mWriter = New System.IO.StreamWriter(tFileName, False, System.Text.Encoding.Default)

                '期间
                tStr = "[期间]" : mWriter.WriteLine(tStr)
                tStr = "文件名=Period.txt" : mWriter.WriteLine(tStr)
                tStr = "字段=会计期间" : mWriter.WriteLine(tStr)
                tStr = "字段=起始日期" : mWriter.WriteLine(tStr)
                tStr = "字段=结束日期" : mWriter.WriteLine(tStr)

                '项目类别
                tStr = "[项目类别]" : mWriter.WriteLine(tStr)
                tStr = "文件名=ProjectType.txt" : mWriter.WriteLine(tStr)
                tStr = "字段=代码" : mWriter.WriteLine(tStr)
                tStr = "字段=名称" : mWriter.WriteLine(tStr)
                tStr = "字段=项目类型" : mWriter.WriteLine(tStr)
                '核算项目
                tStr = "[核算项目]" : mWriter.WriteLine(tStr)
                tStr = "文件名=Project.txt" : mWriter.WriteLine(tStr)
                tStr = "字段=类别" : mWriter.WriteLine(tStr)
                tStr = "字段=代码" : mWriter.WriteLine(tStr)
                tStr = "字段=名称" : mWriter.WriteLine(tStr)
                tStr = "字段=上级代码" : mWriter.WriteLine(tStr)
                tStr = "字段=级次" : mWriter.WriteLine(tStr)
                tStr = "字段=是否明细" : mWriter.WriteLine(tStr)
                '科目
                tStr = "[会计科目]" : mWriter.WriteLine(tStr)
                tStr = "文件名=Account.txt" : mWriter.WriteLine(tStr)
                tStr = "字段=科目代码" : mWriter.WriteLine(tStr) '科目编码 =[X-XX-XXXX-XXXX-XXXX-XXXX-XXXX]
                tStr = "字段=科目名称" : mWriter.WriteLine(tStr) '科目名称
                tStr = "字段=科目性质" : mWriter.WriteLine(tStr) ' 1-资产，2-负债，3-权益，4-成本，5-损益
                tStr = "字段=借贷方向" : mWriter.WriteLine(tStr)
                tStr = "字段=核算项目数" : mWriter.WriteLine(tStr)
                tStr = "字段=项目类别1" : mWriter.WriteLine(tStr)
                tStr = "字段=项目类别2" : mWriter.WriteLine(tStr)
                tStr = "字段=项目类别3" : mWriter.WriteLine(tStr)
                tStr = "字段=项目类别4" : mWriter.WriteLine(tStr)
                tStr = "字段=项目类别5" : mWriter.WriteLine(tStr)
                tStr = "字段=项目类别6" : mWriter.WriteLine(tStr)
                If iAcctType = 1 Then
                    tStr = "字段=上级代码" : mWriter.WriteLine(tStr)
                    tStr = "字段=科目级次" : mWriter.WriteLine(tStr)
                    tStr = "字段=是否明细" : mWriter.WriteLine(tStr)
                End If

                '余额
                tStr = "[科目余额]" : mWriter.WriteLine(tStr)
                tStr = "文件名=Balance.txt" : mWriter.WriteLine(tStr)
                If Not clsFormExpand.OnIsZZGLBal(m_ClsForm) Then
                    tStr = "字段=科目代码" : mWriter.WriteLine(tStr)
                    tStr = "字段=项目代码1" : mWriter.WriteLine(tStr)
                    tStr = "字段=项目代码2" : mWriter.WriteLine(tStr)
                    tStr = "字段=项目代码3" : mWriter.WriteLine(tStr)
                    tStr = "字段=项目代码4" : mWriter.WriteLine(tStr)
                    tStr = "字段=项目代码5" : mWriter.WriteLine(tStr)
                    tStr = "字段=项目代码6" : mWriter.WriteLine(tStr)
                    tStr = "字段=期初余额" : mWriter.WriteLine(tStr)
                    tStr = "字段=期初数量" : mWriter.WriteLine(tStr)
                Else
                    tStr = "字段=科目代码" : mWriter.WriteLine(tStr) '科目编码 =[X-XX-XXXX-XXXX-XXXX-XXXX-XXXX]
                    tStr = "字段=会计期间" : mWriter.WriteLine(tStr)
                    tStr = "字段=期初余额" : mWriter.WriteLine(tStr)
                    tStr = "字段=期初数量" : mWriter.WriteLine(tStr) '数量指外币数量
                    tStr = "字段=借方发生" : mWriter.WriteLine(tStr)
                    tStr = "字段=贷方发生" : mWriter.WriteLine(tStr)
                    tStr = "字段=借方数量" : mWriter.WriteLine(tStr)
                    tStr = "字段=贷方数量" : mWriter.WriteLine(tStr)
                End If

                '凭证
                tStr = "[凭证]" : mWriter.WriteLine(tStr)
                tStr = "文件名=Voucher.txt" : mWriter.WriteLine(tStr)
                tStr = "字段=标志号" : mWriter.WriteLine(tStr)
                tStr = "字段=制单日期" : mWriter.WriteLine(tStr)
                tStr = "字段=会计期间" : mWriter.WriteLine(tStr)
                tStr = "字段=凭证类型" : mWriter.WriteLine(tStr)
                tStr = "字段=凭证号码" : mWriter.WriteLine(tStr)
                tStr = "字段=附件张数" : mWriter.WriteLine(tStr)
                tStr = "字段=科目代码" : mWriter.WriteLine(tStr)
                tStr = "字段=项目代码1" : mWriter.WriteLine(tStr)
                tStr = "字段=项目代码2" : mWriter.WriteLine(tStr)
                tStr = "字段=项目代码3" : mWriter.WriteLine(tStr)
                tStr = "字段=项目代码4" : mWriter.WriteLine(tStr)
                tStr = "字段=项目代码5" : mWriter.WriteLine(tStr)
                tStr = "字段=项目代码6" : mWriter.WriteLine(tStr)
                tStr = "字段=凭证摘要" : mWriter.WriteLine(tStr)
                tStr = "字段=借方金额" : mWriter.WriteLine(tStr)
                tStr = "字段=贷方金额" : mWriter.WriteLine(tStr)
                tStr = "字段=借方数量" : mWriter.WriteLine(tStr)
                tStr = "字段=贷方数量" : mWriter.WriteLine(tStr)
                tStr = "字段=制单人员" : mWriter.WriteLine(tStr)

                tStr = "##" : mWriter.WriteLine(tStr)
                mWriter.Flush()
                mWriter.Close()

                clsComm.DoExchange(tFileName)
            End If

            '存货部分
            If mIntArrExportInfo.Contains(clsComm.eExportInfo.iExportInfo_Inv) Then
                tFileName = sPath & "\InvDefine.txt"
                mWriter = New System.IO.StreamWriter(tFileName, False, System.Text.Encoding.Default)

                '存货性质单据
                tStr = "[存货性质]" : mWriter.WriteLine(tStr)
                tStr = "文件名=ItemType.txt" : mWriter.WriteLine(tStr)
                tStr = "字段=代码" : mWriter.WriteLine(tStr) '0-材料，1-半成品，2-产成品 
                tStr = "字段=名称" : mWriter.WriteLine(tStr) '可用存货属性代码替代

                '存货类别
                tStr = "[存货类别]" : mWriter.WriteLine(tStr)
                tStr = "文件名=ItemCate.txt" : mWriter.WriteLine(tStr)
                tStr = "字段=代码" : mWriter.WriteLine(tStr)
                tStr = "字段=名称" : mWriter.WriteLine(tStr)
                If iICCateType = 1 Then
                    tStr = "字段=上级代码" : mWriter.WriteLine(tStr)
                    tStr = "字段=科目级次" : mWriter.WriteLine(tStr)
                    tStr = "字段=是否明细" : mWriter.WriteLine(tStr)
                End If


                '存货
                tStr = "[存货]" : mWriter.WriteLine(tStr)
                tStr = "文件名=Item.txt" : mWriter.WriteLine(tStr)
                tStr = "字段=存货代码" : mWriter.WriteLine(tStr)
                tStr = "字段=存货名称" : mWriter.WriteLine(tStr)
                tStr = "字段=类别" : mWriter.WriteLine(tStr)
                tStr = "字段=存货性质" : mWriter.WriteLine(tStr)
                tStr = "字段=规格型号" : mWriter.WriteLine(tStr)
                tStr = "字段=计量单位" : mWriter.WriteLine(tStr)
                tStr = "字段=计划价" : mWriter.WriteLine(tStr)
                tStr = "字段=销售价" : mWriter.WriteLine(tStr)
                tStr = "字段=采购价" : mWriter.WriteLine(tStr)
                tStr = "字段=计价方式" : mWriter.WriteLine(tStr)

                '仓库
                tStr = "[仓库]" : mWriter.WriteLine(tStr)
                tStr = "文件名=Stock.txt" : mWriter.WriteLine(tStr)
                tStr = "字段=代码" : mWriter.WriteLine(tStr)
                tStr = "字段=名称" : mWriter.WriteLine(tStr)

                '业务类型文件
                tStr = "[业务类型]" : mWriter.WriteLine(tStr)
                tStr = "文件名=ICType.txt" : mWriter.WriteLine(tStr)
                tStr = "字段=代码" : mWriter.WriteLine(tStr)
                tStr = "字段=名称" : mWriter.WriteLine(tStr)
                tStr = "字段=性质" : mWriter.WriteLine(tStr)

                '余额
                tStr = "[存货余额]" : mWriter.WriteLine(tStr)
                tStr = "文件名=ICBal.txt" : mWriter.WriteLine(tStr)
                tStr = "字段=会计期间" : mWriter.WriteLine(tStr)
                tStr = "字段=存货代码" : mWriter.WriteLine(tStr)
                tStr = "字段=期初数量" : mWriter.WriteLine(tStr)
                tStr = "字段=期初金额" : mWriter.WriteLine(tStr)
                tStr = "字段=本年累计收入数量" : mWriter.WriteLine(tStr)
                tStr = "字段=本年累计收入金额" : mWriter.WriteLine(tStr)
                tStr = "字段=本年累计发出数量" : mWriter.WriteLine(tStr)
                tStr = "字段=本年累计发出金额" : mWriter.WriteLine(tStr)
                tStr = "字段=本期收入数量" : mWriter.WriteLine(tStr)
                tStr = "字段=本期收入金额" : mWriter.WriteLine(tStr)
                tStr = "字段=本期发出数量" : mWriter.WriteLine(tStr)
                tStr = "字段=本期发出金额" : mWriter.WriteLine(tStr)
                tStr = "字段=期末数量" : mWriter.WriteLine(tStr)
                tStr = "字段=期末金额" : mWriter.WriteLine(tStr)
                tStr = "字段=期初差异" : mWriter.WriteLine(tStr) '单位差异(实际成本-期初数量*存货成本单价)*12
                tStr = "字段=本年累计收入差异" : mWriter.WriteLine(tStr)
                tStr = "字段=本年累计发出差异" : mWriter.WriteLine(tStr)
                tStr = "字段=本期收入差异" : mWriter.WriteLine(tStr)
                tStr = "字段=本期发出差异" : mWriter.WriteLine(tStr)
                tStr = "字段=期末差异" : mWriter.WriteLine(tStr)

                '存货收发存单据
                tStr = "[收发存单据]" : mWriter.WriteLine(tStr)
                tStr = "文件名=ICList.txt" : mWriter.WriteLine(tStr)
                tStr = "字段=标志号" : mWriter.WriteLine(tStr)
                tStr = "字段=业务类型" : mWriter.WriteLine(tStr)
                tStr = "字段=单据编号" : mWriter.WriteLine(tStr)
                tStr = "字段=制单日期" : mWriter.WriteLine(tStr)
                tStr = "字段=仓库代码" : mWriter.WriteLine(tStr)    '本仓库,入仓库:入库单；出仓库同理；调整单，对本仓库而言数量拆分：一进一出；盘点：一只单头、多只单身；期初：仅入库
                tStr = "字段=发出仓库代码" : mWriter.WriteLine(tStr)    '发出仓库
                tStr = "字段=客户名称" : mWriter.WriteLine(tStr)
                tStr = "字段=存货代码" : mWriter.WriteLine(tStr)
                tStr = "字段=单价" : mWriter.WriteLine(tStr)
                tStr = "字段=数量" : mWriter.WriteLine(tStr)
                tStr = "字段=金额" : mWriter.WriteLine(tStr)
                tStr = "字段=计划价" : mWriter.WriteLine(tStr)
                tStr = "字段=计划金额" : mWriter.WriteLine(tStr)
                tStr = "字段=摘要" : mWriter.WriteLine(tStr)
                tStr = "字段=制单人员" : mWriter.WriteLine(tStr)

                '存货采购发票
                tStr = "[采购发票]" : mWriter.WriteLine(tStr)
                tStr = "文件名=IC_Buy.txt" : mWriter.WriteLine(tStr)
                tStr = "字段=标志号" : mWriter.WriteLine(tStr)
                tStr = "字段=单据日期" : mWriter.WriteLine(tStr)
                tStr = "字段=发票类型" : mWriter.WriteLine(tStr)
                tStr = "字段=单据号码" : mWriter.WriteLine(tStr)
                tStr = "字段=发票号码" : mWriter.WriteLine(tStr)
                tStr = "字段=客户名称" : mWriter.WriteLine(tStr)      '发货单位(供应商)
                tStr = "字段=存货代码" : mWriter.WriteLine(tStr)
                tStr = "字段=数量" : mWriter.WriteLine(tStr)
                tStr = "字段=计量单位" : mWriter.WriteLine(tStr)
                tStr = "字段=单价" : mWriter.WriteLine(tStr)
                tStr = "字段=金额" : mWriter.WriteLine(tStr)
                tStr = "字段=是否含税" : mWriter.WriteLine(tStr)
                tStr = "字段=税率" : mWriter.WriteLine(tStr)
                tStr = "字段=税额" : mWriter.WriteLine(tStr)
                tStr = "字段=备注" : mWriter.WriteLine(tStr)
                tStr = "字段=原单据号码" : mWriter.WriteLine(tStr)
                tStr = "字段=制单人员" : mWriter.WriteLine(tStr)

                '存货销售发票
                tStr = "[销售发票]" : mWriter.WriteLine(tStr)
                tStr = "文件名=IC_Sale.txt" : mWriter.WriteLine(tStr)
                tStr = "字段=标志号" : mWriter.WriteLine(tStr)
                tStr = "字段=单据日期" : mWriter.WriteLine(tStr)
                tStr = "字段=发票类型" : mWriter.WriteLine(tStr)
                tStr = "字段=单据号码" : mWriter.WriteLine(tStr)
                tStr = "字段=发票号码" : mWriter.WriteLine(tStr)
                tStr = "字段=客户名称" : mWriter.WriteLine(tStr)
                tStr = "字段=存货代码" : mWriter.WriteLine(tStr)
                tStr = "字段=数量" : mWriter.WriteLine(tStr)
                tStr = "字段=计量单位" : mWriter.WriteLine(tStr)
                tStr = "字段=单价" : mWriter.WriteLine(tStr)
                tStr = "字段=金额" : mWriter.WriteLine(tStr)
                tStr = "字段=是否含税" : mWriter.WriteLine(tStr)
                tStr = "字段=税率" : mWriter.WriteLine(tStr)
                tStr = "字段=税额" : mWriter.WriteLine(tStr)
                tStr = "字段=备注" : mWriter.WriteLine(tStr)
                tStr = "字段=原单据号码" : mWriter.WriteLine(tStr)
                tStr = "字段=制单人员" : mWriter.WriteLine(tStr)

                tStr = "##" : mWriter.WriteLine(tStr)
                mWriter.Flush()
                mWriter.Close()

                clsComm.DoExchange(tFileName)
            End If

            '工资部分
            If mIntArrExportInfo.Contains(clsComm.eExportInfo.iExportInfo_Wag) Then
                tFileName = sPath & "\WagDefine.txt"
                mWriter = New System.IO.StreamWriter(tFileName, False, System.Text.Encoding.Default)

                '工资明细
                tStr = "[工资明细]" : mWriter.WriteLine(tStr)
                tStr = "文件名=Wage.txt" : mWriter.WriteLine(tStr)
                tStr = "字段=发放月份" : mWriter.WriteLine(tStr)
                tStr = "字段=人员代码" : mWriter.WriteLine(tStr)
                tStr = "字段=人员名称" : mWriter.WriteLine(tStr)
                tStr = "字段=人员类别" : mWriter.WriteLine(tStr)
                tStr = "字段=是否含税" : mWriter.WriteLine(tStr)
                tStr = "字段=项目名称" : mWriter.WriteLine(tStr)
                tStr = "字段=项目值" : mWriter.WriteLine(tStr)

                tStr = "##" : mWriter.WriteLine(tStr)
                mWriter.Flush()
                mWriter.Close()

                clsComm.DoExchange(tFileName)
            End If

            '固定资产部分
            If mIntArrExportInfo.Contains(clsComm.eExportInfo.iExportInfo_FA) Then
                tFileName = sPath & "\FADefine.txt"
                mWriter = New System.IO.StreamWriter(tFileName, False, System.Text.Encoding.Default)

                '固定资产类别信息：FA_Cate.txt
                tStr = "[固定资产类别]" : mWriter.WriteLine(tStr)
                tStr = "文件名=FA_Cate.txt" : mWriter.WriteLine(tStr)
                tStr = "字段=代码" : mWriter.WriteLine(tStr)
                tStr = "字段=名称" : mWriter.WriteLine(tStr)
                tStr = "字段=上级代码" : mWriter.WriteLine(tStr)
                tStr = "字段=级次" : mWriter.WriteLine(tStr)
                tStr = "字段=是否明细" : mWriter.WriteLine(tStr)

                '固定资产卡片信息：FA_Card.txt
                tStr = "[固定资产卡片]" : mWriter.WriteLine(tStr)
                tStr = "文件名=FA_Card.txt" : mWriter.WriteLine(tStr)
                tStr = "字段=类别" : mWriter.WriteLine(tStr)
                tStr = "字段=卡号" : mWriter.WriteLine(tStr)
                tStr = "字段=代码" : mWriter.WriteLine(tStr)
                tStr = "字段=名称" : mWriter.WriteLine(tStr)
                tStr = "字段=规格型号" : mWriter.WriteLine(tStr)
                tStr = "字段=计量单位" : mWriter.WriteLine(tStr)
                tStr = "字段=数量" : mWriter.WriteLine(tStr)
                tStr = "字段=入帐日期" : mWriter.WriteLine(tStr)
                tStr = "字段=折旧方法" : mWriter.WriteLine(tStr)
                tStr = "字段=使用年限" : mWriter.WriteLine(tStr)
                tStr = "字段=原值" : mWriter.WriteLine(tStr)
                tStr = "字段=累计折旧" : mWriter.WriteLine(tStr)
                tStr = "字段=残值率" : mWriter.WriteLine(tStr)

                '固定资产折旧明细表：FA_Depreciation.txt
                tStr = "[固定资产折旧明细]" : mWriter.WriteLine(tStr)
                tStr = "文件名=FA_Depreciation.txt" : mWriter.WriteLine(tStr)
                tStr = "字段=期间" : mWriter.WriteLine(tStr)
                tStr = "字段=折旧日期" : mWriter.WriteLine(tStr)
                tStr = "字段=固定资产卡号" : mWriter.WriteLine(tStr)
                tStr = "字段=期初原值" : mWriter.WriteLine(tStr)
                tStr = "字段=本期折旧率" : mWriter.WriteLine(tStr)
                tStr = "字段=本期折旧额" : mWriter.WriteLine(tStr)
                tStr = "字段=凭证字" : mWriter.WriteLine(tStr)
                tStr = "字段=凭证号" : mWriter.WriteLine(tStr)

                tStr = "##" : mWriter.WriteLine(tStr)
                mWriter.Flush()
                mWriter.Close()

                clsComm.DoExchange(tFileName)
            End If
        End If
        Return True
ErrCallBack:
        clsFile.xWriteLogs(sPath, Err.Description, True)
        If m_ExportType = eExportType.iExportType_File Then
            If Not IsNothing(mWriter) AndAlso Not IsNothing(mWriter.BaseStream) Then mWriter.Flush() : mWriter.Close()
            clsComm.DoExchange(tFileName)
        End If
    End Function
    '获取导出步骤数
    Public Function xGetExportSteps(ByVal mArrExportInfo As ArrayList) As Integer
        Dim iCount As Integer
        ''1. 财务基础信息：财务主文件在DoExpInfo 跳出，不管是否空文件，都有期间
        If mArrExportInfo.Contains(clsComm.eExportInfo.iExportInfo_Fin) Then
            iCount = iCount + 6
        End If
        ''2. 存货进销存：存货主文件在DoExpInfo 跳出，不管是否空文件，都有期间
        If mArrExportInfo.Contains(clsComm.eExportInfo.iExportInfo_Inv) Then
            iCount = iCount + 9
        End If

        ''3. 工资：工资主文件在DoExpInfo 跳出
        If mArrExportInfo.Contains(clsComm.eExportInfo.iExportInfo_Wag) Then
            iCount = iCount + 1
        End If

        ''4. 固定资产：.固定资管主文件在DoExpInfo 跳出
        If mArrExportInfo.Contains(clsComm.eExportInfo.iExportInfo_FA) Then
            iCount = iCount + 3
        End If

        ''5. 计算总步数

        xGetExportSteps = iCount

    End Function
End Class
