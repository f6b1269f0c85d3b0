' Builds the ordered list of table names for a source-system code and returns it to the caller
' through the ByRef argument v. A Select Case on the code picks one fixed list. Some branches
' store names as literals. Others first parse the connection field m_GetTableConn into vRet and
' m_DBName, then pass each name through fn_TBName or fn_LCTBName. Branches that call GetTabName
' give it a two-column query together with the filled list. Some branches append one name per
' accounting period, taken from the begin and end period combo boxes, so the length of the list
' depends on form state as well as on the code.
Imports CommLib
Imports CommLib.clsComm
Imports CommLib.DBExpand
Imports System.Math
Imports SysProg.OraDbQdr


Partial Public Class frmP8Form
    Inherits System.Windows.Forms.Form

#Region "取各系统表"

    ''' <summary>
    ''' v is assigned only at the very end. An Exit Sub in a parsing branch therefore leaves the
    ''' caller's v as it was. A code that matches no Case, or the empty 010201 case, sets v to
    ''' Nothing. Each branch fills slots by fixed index, so inserting a name shifts every name after
    ''' it.
    ''' </summary>
    Private Sub LoadSQL(ByVal sCode As String, ByVal iDataBaseType As DBExpand.eDataBaseType, ByRef v As Object)
        ' Holds the lookup query handed to GetTabName in the branches that call it. It stays empty
        ' in every other branch.
        Dim sNewSQL1 As String = String.Empty '表名取数
        Dim i As Integer, sYear As String
        ' Starts as Nothing and keeps that value in any branch that never resizes it.
        Dim sNewSQL() As String = Nothing
        ' iLastIndex holds the upper bound before each period extension. iBeg and iEnd hold the
        ' inclusive period range read from the combo boxes.
        Dim iLastIndex As Integer, iBeg As Integer, iEnd As Integer
        ' Codes are compared as exact strings, so length and leading zeros matter: "10101" matches
        ' no Case and yields Nothing.
        Select Case sCode
            Case "010101"
                'GL_首页
                ReDim sNewSQL(24)
                sNewSQL(0) = "GLPeriod"
                sNewSQL(1) = "GLCls "
                sNewSQL(2) = "GLObj"
                sNewSQL(3) = "GLAcct"
                sNewSQL(4) = "GLBal"
                sNewSQL(5) = "GLQtyBal "
                sNewSQL(6) = "GLVch "
                sNewSQL(7) = "ICItem"
                sNewSQL(8) = "ICStock"
                sNewSQL(9) = "ICVch"
                sNewSQL(10) = "ICBal"
                '凭证使用领用解本用表,现金流单据用表  
                sNewSQL(11) = "GLObj"
                sNewSQL(12) = "ICVchEntry"
                sNewSQL(13) = "ICBill"
                sNewSQL(14) = "ICBillEntry"
                sNewSQL(15) = "GLCy"
                sNewSQL(16) = "ICInvoice"
                sNewSQL(17) = "ICInvoiceEntry"
                sNewSQL(18) = "PAData"
                sNewSQL(19) = "PAItem"
                sNewSQL(20) = "GLEmp"
                sNewSQL(21) = "GLEmpGroup"
                sNewSQL(22) = "FAGroup"
                sNewSQL(23) = "FACard"
                sNewSQL(24) = "FABal"
            Case "010102"
                ' 37 literal names in slots 0 to 36, used exactly as written with no name
                ' resolution and no connection parsing.
                ReDim sNewSQL(36)
                sNewSQL(0) = "t_ItemClass"
                sNewSQL(1) = "t_Item "
                sNewSQL(2) = "t_Account"
                sNewSQL(3) = "T_AcctGroup"
                sNewSQL(4) = "t_ItemDetail"
                sNewSQL(5) = "t_Balance "
                sNewSQL(6) = "t_QuantityBalance "
                sNewSQL(7) = "t_Voucher"
                sNewSQL(8) = "t_VoucherEntry"
                sNewSQL(9) = "t_VoucherGroup"
                sNewSQL(10) = "t_User"
                sNewSQL(11) = "t_ICItem"
                sNewSQL(12) = "t_MeasureUnit"
                sNewSQL(13) = "t_Stock"
                sNewSQL(14) = "ICTransType"
                sNewSQL(15) = "ICBal"
                sNewSQL(16) = "ICStockBill"
                sNewSQL(17) = "ICStockBillEntry"
                sNewSQL(18) = "ICPurBill"
                sNewSQL(19) = "ICPurEntry"
                sNewSQL(20) = "t_UnitGroup"
                sNewSQL(21) = "t_Currency"
                sNewSQL(22) = "ICSale"
                sNewSQL(23) = "ICSaleEntry"
                sNewSQL(24) = "t_PAData"
                sNewSQL(25) = "t_PA_pama"
                sNewSQL(26) = "t_PAItemCls"
                sNewSQL(27) = "t_PAItem"
                sNewSQL(28) = "t_PA_ItemClsV"
                sNewSQL(29) = "t_PA_Item"
                sNewSQL(30) = "t_PA_Personal"
                sNewSQL(31) = "t_PA_ItemRef"
                sNewSQL(32) = "t_FAGroup"
                sNewSQL(33) = "t_FABalance"
                sNewSQL(34) = "t_FABalCard"
                sNewSQL(35) = "t_FADeprMethod"
                sNewSQL(36) = "t_SystemProfile"

            ' From here on, branches that resolve names first parse the connection text. Branches
            ' with literal names never read m_GetTableConn.
            Case "010103"
                ' Cleared first, so an early exit below leaves m_DBName empty rather than holding
                ' a value set for an earlier code.
                m_DBName = ""
                If Not m_GetTableConn = "" Then
                    ' The connection text must contain at least one "||" separator. vRet(1) is
                    ' read two lines later, and a string without a separator splits into a single
                    ' element, so that read throws.
                    If IsNothing(vRet) Then vRet = Split(m_GetTableConn, "||")
                    ' m_GetTableConn is overwritten with part 0. After the first parse it no
                    ' longer holds the "||" form, and part 1 becomes m_DBName.
                    m_GetTableConn = vRet(0)
                    m_DBName = vRet(1)
                Else
                    ' With no connection text the sub ends here, before v is assigned, so the
                    ' caller sees whatever v held before the call.
                    Exit Sub
                End If
                ReDim sNewSQL(12)
                ' Every name in this branch goes through fn_TBName with an empty second argument
                ' and 0 as the third. m_DBName is already set by this point.
                sNewSQL(0) = fn_TBName("TSYSCOREENTERPRISE", "", 0)
                sNewSQL(1) = fn_TBName("TGLRASTBOOKCFGLINE", "", 0)
                sNewSQL(2) = fn_TBName("TGLRFISCALTERM", "", 0)
                sNewSQL(3) = fn_TBName("TGLRACCTITEMTYPE", "", 0)
                sNewSQL(4) = fn_TBName("TGLRFACCOUNT", "", 0)
                sNewSQL(5) = fn_TBName("TGLRGENERALLEDGER", "", 0)
                sNewSQL(6) = fn_TBName("TGLRQUANTITYBOOK", "", 0)
                sNewSQL(7) = fn_TBName("TGLRASSISTBOOKCFG", "", 0)
                sNewSQL(8) = fn_TBName("TGLRFVOUCHER", "", 0)
                sNewSQL(9) = fn_TBName("TGLRFVCAT", "", 0)
                sNewSQL(10) = fn_TBName("TGLRFVOUCHERLINE", "", 0)
                sNewSQL(11) = fn_TBName("TSYSCOREACCOUNT", "", 0)
                sNewSQL(12) = fn_TBName("TGLRFVLINEDATA", "", 0)

                ' The query is built on the resolved name of TGLRACCTITEMTYPE and selects the TOID
                ' and TTABLENAME columns. GetTabName receives it together with the filled list and
                ' an empty third argument.
                sNewSQL1 = "select TOID,TTABLENAME from " & fn_TBName("TGLRACCTITEMTYPE", "", 0)
                Call GetTabName(sNewSQL1, sNewSQL, "")

            ' 010201 has no body. sNewSQL stays Nothing, so v is set to Nothing.
            Case "010201"
            Case "010202"
                ' 13 literal names, slots 0 to 12, followed by the GetTabName call.
                ReDim sNewSQL(14)
                sNewSQL(0) = "g_Period"
                sNewSQL(1) = "g_enter"
                sNewSQL(2) = "g_depart"
                sNewSQL(3) = "g_person"
                sNewSQL(4) = "g_item"
                sNewSQL(5) = "g_items "
                sNewSQL(6) = "g_code "
                sNewSQL(7) = "G_Accass"
                sNewSQL(8) = "G_accsum"
                sNewSQL(9) = "g_Sign"
                sNewSQL(10) = "g_user"
                sNewSQL(11) = "g_pvouch"
                sNewSQL(12) = "g_pvouchs"
                ' Selects citem_id twice, ordered by the first column. This is the only branch
                ' that passes a non-empty third argument to GetTabName, namely g_itemss.
                sNewSQL1 = " SELECT citem_id,citem_id FROM g_item order by 1"
                Call GetTabName(sNewSQL1, sNewSQL, "g_itemss")
            ' Both codes share one list of 38 literal names.
            Case "010203", "010204"
                ReDim sNewSQL(37)
                sNewSQL(0) = "UA_Period"
                sNewSQL(1) = "Vendor "
                sNewSQL(2) = "Customer"
                sNewSQL(3) = "Department"
                sNewSQL(4) = "Person"
                sNewSQL(5) = "fItem "
                sNewSQL(6) = "code "
                sNewSQL(7) = "GL_accsum"
                sNewSQL(8) = "GL_accass"
                sNewSQL(9) = "GL_accvouch"
                sNewSQL(10) = "InventoryClass"
                sNewSQL(11) = "Inventory"
                sNewSQL(12) = "Warehouse"
                sNewSQL(13) = "Rd_Style"
                sNewSQL(14) = "RdRecord"
                sNewSQL(15) = "RdRecords"
                sNewSQL(16) = "TransVouch"
                sNewSQL(17) = "IA_Summary"
                ' TransVouch here repeats slot 16, and Inventory at slot 23 repeats slot 11. Both
                ' copies are kept, so the list length stays 38.
                sNewSQL(18) = "TransVouch"
                sNewSQL(19) = "TransVouchs"
                sNewSQL(20) = "PurBillVouch"
                sNewSQL(21) = "PurBillVouchs"
                sNewSQL(22) = "Ap_VouchType"
                sNewSQL(23) = "Inventory"
                sNewSQL(24) = "ComputationUnit"
                sNewSQL(25) = "SaleBillVouch"
                sNewSQL(26) = "SaleBillVouchs"
                sNewSQL(27) = "WA_GZItem"
                sNewSQL(28) = "WA_GZtblset"
                sNewSQL(29) = "WA_GZData"
                sNewSQL(30) = "WA_psn"
                sNewSQL(31) = "WA_grade"
                sNewSQL(32) = "WA_account"
                sNewSQL(33) = "fa_AssetTypes"
                sNewSQL(34) = "fa_Cards"
                sNewSQL(35) = "fa_Depreciations"
                sNewSQL(36) = "fa_DeprTransactions"
                sNewSQL(37) = "AccInformation"
                ' Reads each distinct non-empty citem_class with its ctable from fItem, ordered by
                ' class, and hands that query and the list to GetTabName.
                sNewSQL1 = "select distinct citem_class,ctable from fItem where citem_class <> ''order by 1"
                Call GetTabName(sNewSQL1, sNewSQL, "")
            Case "010205"
                ' 12 literal names, with no connection parsing and no GetTabName call.
                ReDim sNewSQL(11)
                sNewSQL(0) = "sys_dwml"
                sNewSQL(1) = "sys_kjnd"
                sNewSQL(2) = "sys_kjqj"
                sNewSQL(3) = "zz_xm"
                sNewSQL(4) = "zz_dlkm"
                sNewSQL(5) = "ZZ_KM "
                sNewSQL(6) = "zz_ye "
                sNewSQL(7) = "zz_xmye"
                sNewSQL(8) = "ZZ_PZ"
                sNewSQL(9) = "ZZ_FL"
                sNewSQL(10) = "zz_bz"
            Case "010206"
                ' Same clear, parse and early-exit guard as in 010103, before any name is
                ' resolved.
                m_DBName = ""
                If Not m_GetTableConn = "" Then
                    ' Splits only while vRet is Nothing, so a later call reuses the parts taken
                    ' from the first split instead of splitting the already cut string.
                    If IsNothing(vRet) Then vRet = Split(m_GetTableConn, "||")
                    m_GetTableConn = vRet(0)
                    m_DBName = vRet(1)
                Else
                    Exit Sub
                End If
                ReDim sNewSQL(16)
                ' 17 names, all resolved through fn_TBName with third argument 0.
                sNewSQL(0) = fn_TBName("bd_corp", "", 0)
                sNewSQL(1) = fn_TBName("bd_glorgbook", "", 0)
                sNewSQL(2) = fn_TBName("bd_glorg", "", 0)
                sNewSQL(3) = fn_TBName("bd_glbook", "", 0)
                sNewSQL(4) = fn_TBName("bd_accperiod", "", 0)
                sNewSQL(5) = fn_TBName("bd_accperiodmonth", "", 0)
                sNewSQL(6) = fn_TBName("bd_bdinfo", "", 0)
                sNewSQL(7) = fn_TBName("bd_subjass", "", 0)
                sNewSQL(8) = fn_TBName("bd_accsubj", "", 0)
                sNewSQL(9) = fn_TBName("gl_freevalue", "", 0)
                sNewSQL(10) = fn_TBName("bd_subjtype", "", 0)
                sNewSQL(11) = fn_TBName("gl_balance", "", 0)
                sNewSQL(12) = fn_TBName("bd_voucherType", "", 0)
                sNewSQL(13) = fn_TBName("sm_user", "", 0)
                sNewSQL(14) = fn_TBName("gl_voucher", "", 0)
                sNewSQL(15) = fn_TBName("gl_detail", "", 0)
                sNewSQL(16) = fn_TBName("bd_accsubj_histry", "", 0)
            Case "010207"
                ' Same guard as the other parsing branches. An empty connection field ends the sub
                ' before anything is resolved.
                m_DBName = ""
                If Not m_GetTableConn = "" Then
                    If IsNothing(vRet) Then vRet = Split(m_GetTableConn, "||")
                    m_GetTableConn = vRet(0)
                    m_DBName = vRet(1)
                Else
                    Exit Sub
                End If
                ReDim sNewSQL(20)
                sNewSQL(0) = fn_TBName("CA_COMPANY", "", 0)
                sNewSQL(1) = fn_TBName("BA_MEND", "", 0)
                sNewSQL(2) = fn_TBName("BA_FITEM", "", 0)
                ' Here dual goes through fn_TBName like the real tables, whereas the newer 010301
                ' list stores dual as a plain literal.
                sNewSQL(3) = fn_TBName("dual", "", 0)
                sNewSQL(4) = fn_TBName("BA_CUSTOMER", "", 0)
                sNewSQL(5) = fn_TBName("BA_VENDOR", "", 0)
                sNewSQL(6) = fn_TBName("CA_USERSEXT", "", 0)
                sNewSQL(7) = fn_TBName("CA_DEPTPART", "", 0)
                sNewSQL(8) = fn_TBName("BA_FDETAILEDITEM", "", 0)
                sNewSQL(9) = fn_TBName("BA_SUBCODE", "", 0)
                sNewSQL(10) = fn_TBName("BA_ACCSUM", "", 0)
                sNewSQL(11) = fn_TBName("BA_ACCASS", "", 0)
                sNewSQL(12) = fn_TBName("BA_ACCVOUCH", "", 0)
                sNewSQL(13) = fn_TBName("ST_PRODUCTTYPE", "", 0)
                sNewSQL(14) = fn_TBName("ST_COMPRODUCT", "", 0)
                sNewSQL(15) = fn_TBName("ST_COMWAREHOUSE", "", 0)
                sNewSQL(16) = fn_TBName("ST_BILLINOUTTYPE", "", 0)
                sNewSQL(17) = fn_TBName("ST_BILLTYPE", "", 0)
                sNewSQL(18) = fn_TBName("ST_COMWAREAMOUNT", "", 0)
                sNewSQL(19) = fn_TBName("ST_STKBILLDETAIL", "", 0)
                sNewSQL(20) = fn_TBName("ST_STKMOVEDETAIL", "", 0)
            Case "010301" '小企业会计制度 VBQ 版本2代码为010301  2015.12.10
                m_DBName = ""
                If Not m_GetTableConn = "" Then
                    '内存排查，2014.10.30改
                    If IsNothing(vRet) Then vRet = Split(m_GetTableConn, "||")
                    m_GetTableConn = vRet(0)
                    m_DBName = vRet(1)
                    ' This branch also reads vRet(2) as the year value, so the connection text
                    ' needs at least two "||" separators, giving three parts.
                    sYear = vRet(2)
                Else
                    Exit Sub
                End If
                '年度>6 是2016年往后
                If sYear > 6 Then
                    ReDim sNewSQL(44)
                    ' In both year ranges names go through fn_LCTBName with one empty argument,
                    ' not through fn_TBName.
                    sNewSQL(0) = fn_LCTBName("LSCONF", "")
                    sNewSQL(1) = "gsdbztxx" ' 于2015.04.09 询问并确定 用 gsdbztxx 代 gsdbztxx_2016
                    sNewSQL(2) = fn_LCTBName("LSKJQJ", "")

                    sNewSQL(3) = fn_LCTBName("ZWXMLB", "")
                    sNewSQL(4) = fn_LCTBName("ZWWLDW", "")
                    ' A second threshold nested inside the first, deciding slot 5. For example,
                    ' sYear "10" stores ZWBMZD, while "8" stores ZWBMZD_BASE.
                    If sYear > 9 Then
                        sNewSQL(5) = fn_LCTBName("ZWBMZD", "")
                    Else
                        sNewSQL(5) = fn_LCTBName("ZWBMZD_BASE", "")
                    End If
                    sNewSQL(6) = fn_LCTBName("ZWZGZD", "")
                    sNewSQL(7) = fn_LCTBName("ZWHSXM", "")
                    sNewSQL(8) = fn_LCTBName("ZWKMZX", "")
                    sNewSQL(9) = fn_LCTBName("ZWKMZD", "")
                    sNewSQL(10) = fn_LCTBName("ZWPZK", "")
                    sNewSQL(11) = fn_LCTBName("ZWPZFL", "")
                    sNewSQL(12) = fn_LCTBName("ZWPZLX", "")
                    sNewSQL(13) = fn_LCTBName("LSWLLB", "")
                    ' dual is stored as a literal and does not pass through fn_LCTBName.
                    sNewSQL(14) = "dual"
                    sNewSQL(15) = fn_LCTBName("LSWLZD", "")
                    sNewSQL(16) = fn_LCTBName("JSJLDW", "")
                    sNewSQL(17) = fn_LCTBName("LSCKZD", "")
                    sNewSQL(18) = fn_LCTBName("KCCKYE", "")
                    sNewSQL(19) = fn_LCTBName("KCCYYE", "")
                    sNewSQL(20) = fn_LCTBName("KCRKD1", "")
                    sNewSQL(21) = fn_LCTBName("KCRKD2", "")
                    sNewSQL(22) = fn_LCTBName("KCCKD1", "")
                    sNewSQL(23) = fn_LCTBName("KCCKD2", "")
                    sNewSQL(24) = fn_LCTBName("CGFP1", "")
                    sNewSQL(25) = fn_LCTBName("CGFP2", "")
                    sNewSQL(26) = fn_LCTBName("LSWBZD", "")
                    sNewSQL(27) = fn_LCTBName("CGFPLB", "")
                    sNewSQL(28) = fn_LCTBName("XSFP", "")
                    sNewSQL(29) = fn_LCTBName("XSFPMX", "")
                    sNewSQL(30) = fn_LCTBName("XSFPZL", "")
                    sNewSQL(31) = fn_LCTBName("GZJGZD_BAK", "")
                    sNewSQL(32) = fn_LCTBName("GZBASE_BAK", "")
                    ' GZJGZD_BAK fills both slot 31 and slot 33, and ZWHSXM appears at slots 7 and
                    ' 41. All duplicates are kept so slot numbers stay fixed.
                    sNewSQL(33) = fn_LCTBName("GZJGZD_BAK", "")
                    sNewSQL(34) = fn_LCTBName("GZLBZD", "")
                    sNewSQL(35) = fn_LCTBName("GDZCLB", "")
                    sNewSQL(36) = fn_LCTBName("GDZCZY", "")
                    sNewSQL(37) = fn_LCTBName("GDZJFF", "")
                    sNewSQL(38) = fn_LCTBName("GDZCMX", "")
                    sNewSQL(39) = fn_LCTBName("ZWKMJE", "")
                    sNewSQL(40) = fn_LCTBName("ZWKMSL", "")
                    sNewSQL(41) = fn_LCTBName("ZWHSXM", "")
                    sNewSQL(42) = fn_LCTBName("ZWFZJE", "")
                    sNewSQL(43) = fn_LCTBName("ZWFZSL", "")
                    sNewSQL(44) = fn_LCTBName("ZWFZYS", "")
                Else
                    ' Years of 6 or below use this shorter list. LSKMZD and LSZGZD each take two
                    ' slots, at 5 and 9 and at 1 and 10.
                    ReDim sNewSQL(16)
                    sNewSQL(0) = fn_LCTBName("LSWLDW", "") '物料单位
                    sNewSQL(1) = fn_LCTBName("LSZGZD", "") '职工字典
                    sNewSQL(2) = fn_LCTBName("LSDWZD", "") '单位字典
                    sNewSQL(3) = fn_LCTBName("LSHSFL", "") '核算分类
                    sNewSQL(4) = fn_LCTBName("LSHSZD", "") '核算字典
                    sNewSQL(5) = fn_LCTBName("LSKMZD", "") '科目字典
                    sNewSQL(6) = fn_LCTBName("LSKMSL", "") '科目数量
                    sNewSQL(7) = fn_LCTBName("LSWLJE", "") '物料金额
                    sNewSQL(8) = fn_LCTBName("LSWLSL", "") '物料数量
                    sNewSQL(9) = fn_LCTBName("LSKMZD", "") '科目字典
                    sNewSQL(10) = fn_LCTBName("LSZGZD", "") '职工字典
                    sNewSQL(11) = fn_LCTBName("LSZGJE", "") '职工金额
                    sNewSQL(12) = fn_LCTBName("LSHSJE", "") '核算金额
                    sNewSQL(13) = fn_LCTBName("LSHSSL", "") '核算数量
                    sNewSQL(14) = fn_LCTBName("LSPZK1", "") '凭证库1
                    sNewSQL(15) = fn_LCTBName("LSPZBH", "") '凭证编号
                    sNewSQL(16) = fn_LCTBName("LSHSPZ", "") '核算凭证
                End If
            Case "010302"
                m_DBName = ""
                If Not m_GetTableConn = "" Then
                    If IsNothing(vRet) Then vRet = Split(m_GetTableConn, "||")
                    m_GetTableConn = vRet(0)
                    m_DBName = vRet(1)
                Else
                    Exit Sub
                End If
                ReDim sNewSQL(17)
                ' Unlike the other branches, the third fn_TBName argument varies. LSKJQJ and every
                ' name from LSCP onward pass 1, and the rest pass 0.
                sNewSQL(0) = fn_TBName("LSBZDW", "", 0)
                sNewSQL(1) = fn_TBName("LSDWCN", "", 0)
                sNewSQL(2) = fn_TBName("LSKJQJ", "", 1)
                sNewSQL(3) = fn_TBName("LSWLDW", "", 0)
                sNewSQL(4) = fn_TBName("LSBMZD", "", 0)
                sNewSQL(5) = fn_TBName("LSZGZD", "", 0)
                sNewSQL(6) = fn_TBName("LSCP", "", 1)
                sNewSQL(7) = fn_TBName("LSXMLB", "", 1)
                sNewSQL(8) = fn_TBName("LSHSXM", "", 1)
                sNewSQL(9) = fn_TBName("ZWKMZD", "", 1)
                sNewSQL(10) = fn_TBName("ZWHSGX", "", 1)
                sNewSQL(11) = fn_TBName("ZWKMYE", "", 1)
                sNewSQL(12) = fn_TBName("ZWFZYE", "", 1)
                sNewSQL(13) = fn_TBName("ZWPZK", "", 1)
                sNewSQL(14) = fn_TBName("ZWPZLX", "", 1)
                sNewSQL(15) = fn_TBName("ZWPZFL", "", 1)
                sNewSQL(16) = fn_TBName("ZWFZYS", "", 1)
                sNewSQL(17) = fn_TBName("LSGSCS", "", 1)
            Case "010401"
                m_DBName = ""
                If Not m_GetTableConn = "" Then
                    If IsNothing(vRet) Then vRet = Split(m_GetTableConn, "||")
                    m_GetTableConn = vRet(0)
                    m_DBName = vRet(1)
                Else
                    Exit Sub
                End If
                ReDim sNewSQL(32)
                ' 33 fixed names in slots 0 to 32, with dwtx at 3 and 23 and gz_kx at 24 and 27.
                ' Two per-period runs follow.
                sNewSQL(0) = fn_TBName("unit", "", 0)
                sNewSQL(1) = fn_TBName("year", "", 0)
                sNewSQL(2) = fn_TBName("z_jzbz", "", 0)
                sNewSQL(3) = fn_TBName("dwtx", "", 0)
                sNewSQL(4) = fn_TBName("z_bmry", "", 0)
                sNewSQL(5) = fn_TBName("z_gr", "", 0)
                sNewSQL(6) = fn_TBName("z_items", "", 0) '部门
                sNewSQL(7) = fn_TBName("z_projkm", "", 0)
                sNewSQL(8) = fn_TBName("km", "", 0)
                sNewSQL(9) = fn_TBName("hz", "", 0)
                sNewSQL(10) = fn_TBName("slhz", "", 0)
                sNewSQL(11) = fn_TBName("z_dwwl", "", 0)
                sNewSQL(12) = fn_TBName("z_grwl", "", 0)
                sNewSQL(13) = fn_TBName("bmhz", "", 0)
                sNewSQL(14) = fn_TBName("z_proj", "", 0)
                sNewSQL(15) = fn_TBName("z_pzxm", "", 0)
                sNewSQL(16) = fn_TBName("pzlxzdy", "", 0)
                sNewSQL(17) = fn_TBName("kc_chlb", "", 0)
                sNewSQL(18) = fn_TBName("kc_dm", "", 0)
                sNewSQL(19) = fn_TBName("kc_ck", "", 0)
                sNewSQL(20) = fn_TBName("kc_ly", "", 0)
                sNewSQL(21) = fn_TBName("kc_yt", "", 0)
                sNewSQL(22) = fn_TBName("kc_dj", "", 0)
                sNewSQL(23) = fn_TBName("dwtx", "", 0)
                sNewSQL(24) = fn_TBName("gz_kx", "", 0)
                sNewSQL(25) = fn_TBName("gz_data", "", 0)
                sNewSQL(26) = fn_TBName("gz_class", "", 0)
                sNewSQL(27) = fn_TBName("gz_kx", "", 0)
                sNewSQL(28) = fn_TBName("gd_jzbz", "", 0)
                sNewSQL(29) = fn_TBName("gd_kp", "", 0)
                sNewSQL(30) = fn_TBName("gd_zjff", "", 0)
                sNewSQL(31) = fn_TBName("gd_mx", "", 0)
                sNewSQL(32) = fn_TBName("pzlx", "", 0)
                ' The list then grows by one slot per period in the inclusive range from begin to
                ' end. With begin 3, end 5 and bound 32, the new bound is 32 + 5 - 3 + 1 = 35.
                iLastIndex = UBound(sNewSQL) '取最后一条的索引
                ' Both combo box texts are read as integers through clsComm.xFormat. The same two
                ' reads repeat on the next two lines to fill iBeg and iEnd.
                ReDim Preserve sNewSQL(iLastIndex + clsComm.xFormat(cobEndPeriod.Text, clsComm.iDataFormat.iInteger, Nothing, 0) - clsComm.xFormat(cobBegPeriod.Text, clsComm.iDataFormat.iInteger, Nothing, 0) + 1)
                iBeg = clsComm.xFormat(cobBegPeriod.Text, clsComm.iDataFormat.iInteger, Nothing, 0)
                iEnd = clsComm.xFormat(cobEndPeriod.Text, clsComm.iDataFormat.iInteger, Nothing, 0)
                For i = iBeg To iEnd
                    ' The index iLastIndex + i - iBeg + 1 maps the first period to the first new
                    ' slot. Format with "00" pads single digits, so in the example slots 33 to 35
                    ' get z_pz03, z_pz04 and z_pz05, and period 12 would give z_pz12.
                    sNewSQL(iLastIndex + i - iBeg + 1) = fn_TBName("z_pz" & Format(i, "00"), "", 0)
                Next
                ' Taken again after the first extension, so the kc_mx names land after the z_pz
                ' names. Continuing the example, bound 35 grows to 38 and slots 36 to 38 get
                ' kc_mx03 to kc_mx05.
                iLastIndex = UBound(sNewSQL) '取最后一条的索引
                ReDim Preserve sNewSQL(iLastIndex + clsComm.xFormat(cobEndPeriod.Text, clsComm.iDataFormat.iInteger, Nothing, 0) - clsComm.xFormat(cobBegPeriod.Text, clsComm.iDataFormat.iInteger, Nothing, 0) + 1)
                iBeg = clsComm.xFormat(cobBegPeriod.Text, clsComm.iDataFormat.iInteger, Nothing, 0)
                iEnd = clsComm.xFormat(cobEndPeriod.Text, clsComm.iDataFormat.iInteger, Nothing, 0)
                For i = iBeg To iEnd
                    sNewSQL(iLastIndex + i - iBeg + 1) = fn_TBName("kc_mx" & Format(i, "00"), "", 0)
                Next
            Case "010402"
                m_DBName = ""
                If Not m_GetTableConn = "" Then
                    If IsNothing(vRet) Then vRet = Split(m_GetTableConn, "||")
                    m_GetTableConn = vRet(0)
                    m_DBName = vRet(1)
                Else
                    Exit Sub
                End If
                ' 34 fixed names in slots 0 to 33, followed by one gl_trn name per period.
                ReDim sNewSQL(33)
                sNewSQL(0) = fn_TBName("ngusers", "", 0)
                sNewSQL(1) = fn_TBName("ngyeardb", "", 0)
                sNewSQL(2) = fn_TBName("accper", "", 0)
                sNewSQL(3) = fn_TBName("customfile", "", 0)
                sNewSQL(4) = fn_TBName("supplyfile", "", 0)
                sNewSQL(5) = fn_TBName("employee", "", 0)
                sNewSQL(6) = fn_TBName("dept", "", 0)
                sNewSQL(7) = fn_TBName("fg_item", "", 0)
                sNewSQL(8) = fn_TBName("fg_acco", "", 0)

                sNewSQL(9) = fn_TBName("gl_quan", "", 0)
                sNewSQL(10) = fn_TBName("cu_total", "", 0)
                sNewSQL(11) = fn_TBName("cu_quan", "", 0)
                sNewSQL(12) = fn_TBName("ve_total", "", 0)
                sNewSQL(13) = fn_TBName("ve_quan", "", 0)

                sNewSQL(14) = fn_TBName("gl_indi", "", 0)
                sNewSQL(15) = fn_TBName("gl_dept", "", 0)
                sNewSQL(16) = fn_TBName("gl_dequan", "", 0)
                sNewSQL(17) = fn_TBName("gl_proj", "", 0)
                sNewSQL(18) = fn_TBName("gl_trtype", "", 0)
                sNewSQL(19) = fn_TBName("gl_projtr", "", 0)
                sNewSQL(20) = fn_TBName("prdclass", "", 0)
                sNewSQL(21) = fn_TBName("itemtype", "", 0)
                sNewSQL(22) = fn_TBName("itemdata", "", 0)
                sNewSQL(23) = fn_TBName("msunit", "", 0)
                sNewSQL(24) = fn_TBName("warehouse", "", 0)
                sNewSQL(25) = fn_TBName("transtype", "", 0)
                sNewSQL(26) = fn_TBName("ec_invtory", "", 0)
                sNewSQL(27) = fn_TBName("billhead", "", 0)
                sNewSQL(28) = fn_TBName("billbody", "", 0)
                sNewSQL(29) = fn_TBName("enterprise", "", 0)
                sNewSQL(30) = fn_TBName("fa_class", "", 0)
                sNewSQL(31) = fn_TBName("fa_method", "", 0)
                sNewSQL(32) = fn_TBName("fa_card", "", 0)
                sNewSQL(33) = fn_TBName("fa_change", "", 0)

                ' Same extension as in 010401, but applied only once. With bound 33 and periods 1
                ' to 12, the bound becomes 33 + 12 - 1 + 1 = 45, and slots 34 to 45 hold gl_trn01
                ' to gl_trn12.
                iLastIndex = UBound(sNewSQL) '取最后一条的索引
                ReDim Preserve sNewSQL(iLastIndex + clsComm.xFormat(cobEndPeriod.Text, clsComm.iDataFormat.iInteger, Nothing, 0) - clsComm.xFormat(cobBegPeriod.Text, clsComm.iDataFormat.iInteger, Nothing, 0) + 1)
                iBeg = clsComm.xFormat(cobBegPeriod.Text, clsComm.iDataFormat.iInteger, Nothing, 0)
                iEnd = clsComm.xFormat(cobEndPeriod.Text, clsComm.iDataFormat.iInteger, Nothing, 0)
                For i = iBeg To iEnd
                    sNewSQL(iLastIndex + i - iBeg + 1) = fn_TBName("gl_trn" & Format(i, "00"), "", 0)
                Next


            Case "010403"
                m_DBName = ""
                If Not m_GetTableConn = "" Then '内存排除,2014.10.29 
                    If IsNothing(vRet) Then vRet = Split(m_GetTableConn, "||")
                    m_GetTableConn = vRet(0)
                    m_DBName = vRet(1)
                Else
                    Exit Sub
                End If
                ' A 25-name list close to 010402's. It adds gl_acco and fg_orglist and leaves out
                ' the quantity, bill, enterprise and fixed-asset tables.
                ReDim sNewSQL(24)
                sNewSQL(0) = fn_TBName("ngusers", "", 0)
                sNewSQL(1) = fn_TBName("ngyeardb", "", 0)
                sNewSQL(2) = fn_TBName("accper", "", 0)
                sNewSQL(3) = fn_TBName("customfile", "", 0)
                sNewSQL(4) = fn_TBName("supplyfile", "", 0)
                sNewSQL(5) = fn_TBName("employee", "", 0)
                sNewSQL(6) = fn_TBName("dept", "", 0)
                sNewSQL(7) = fn_TBName("fg_item", "", 0)
                sNewSQL(8) = fn_TBName("fg_acco", "", 0)

                sNewSQL(9) = fn_TBName("gl_acco", "", 0)

                sNewSQL(10) = fn_TBName("fg_orglist", "", 0)

                sNewSQL(11) = fn_TBName("cu_total", "", 0)

                sNewSQL(12) = fn_TBName("ve_total", "", 0)

                sNewSQL(13) = fn_TBName("gl_indi", "", 0)
                sNewSQL(14) = fn_TBName("gl_dept", "", 0)
                sNewSQL(15) = fn_TBName("gl_proj", "", 0)
                sNewSQL(16) = fn_TBName("gl_trtype", "", 0)
                sNewSQL(17) = fn_TBName("gl_projtr", "", 0)
                sNewSQL(18) = fn_TBName("prdclass", "", 0)
                sNewSQL(19) = fn_TBName("itemtype", "", 0)
                sNewSQL(20) = fn_TBName("itemdata", "", 0)
                sNewSQL(21) = fn_TBName("msunit", "", 0)
                sNewSQL(22) = fn_TBName("warehouse", "", 0)
                sNewSQL(23) = fn_TBName("transtype", "", 0)
                sNewSQL(24) = fn_TBName("ec_invtory", "", 0)

                ' Here the gl_trn names start at slot 25. For example, periods 1 to 3 give bound
                ' 24 + 3 - 1 + 1 = 27, with gl_trn01 to gl_trn03 in slots 25 to 27.
                iLastIndex = UBound(sNewSQL) '取最后一条的索引
                ReDim Preserve sNewSQL(iLastIndex + clsComm.xFormat(cobEndPeriod.Text, clsComm.iDataFormat.iInteger, Nothing, 0) - clsComm.xFormat(cobBegPeriod.Text, clsComm.iDataFormat.iInteger, Nothing, 0) + 1)
                iBeg = clsComm.xFormat(cobBegPeriod.Text, clsComm.iDataFormat.iInteger, Nothing, 0)
                iEnd = clsComm.xFormat(cobEndPeriod.Text, clsComm.iDataFormat.iInteger, Nothing, 0)

                For i = iBeg To iEnd
                    sNewSQL(iLastIndex + i - iBeg + 1) = fn_TBName("gl_trn" & Format(i, "00"), "", 0)
                Next

            Case "010501"
                ' The same 35 names as 010502, but stored as literals with no connection parsing.
                ReDim sNewSQL(34)
                sNewSQL(0) = "Business"
                sNewSQL(1) = "AccountYear"
                sNewSQL(2) = "AccountPeriod"
                sNewSQL(3) = "Customer"
                sNewSQL(4) = "Department"
                sNewSQL(5) = "Employee"
                sNewSQL(6) = "Class1"
                sNewSQL(7) = "Class2"
                sNewSQL(8) = "Account"
                sNewSQL(9) = "AccountDaily"
                sNewSQL(10) = "Voucher"
                sNewSQL(11) = "VoucherDetail"
                sNewSQL(12) = "VoucherType"
                sNewSQL(13) = "Operator"
                sNewSQL(14) = "ItemType"
                sNewSQL(15) = "ItemNature"
                sNewSQL(16) = "Item"
                sNewSQL(17) = "ItemUnit"
                sNewSQL(18) = "Position"
                sNewSQL(19) = "ActivityType"
                sNewSQL(20) = "ItemActivity"
                sNewSQL(21) = "ItemActivityDetail"
                sNewSQL(22) = "ReceiptType"
                sNewSQL(23) = "Tax"
                sNewSQL(24) = "Currencys"
                sNewSQL(25) = "ItemDaily2"
                sNewSQL(26) = "ViewField"
                sNewSQL(27) = "Salary"
                sNewSQL(28) = "SalaryList"
                sNewSQL(29) = "SalaryField"
                sNewSQL(30) = "EmployeeType"
                sNewSQL(31) = "FIXEDTYPE"
                sNewSQL(32) = "FIXEDCARD"
                sNewSQL(33) = "FIXEDALTER"
                sNewSQL(34) = "FixedBalance"
            Case "010502"
                m_DBName = ""
                If Not m_GetTableConn = "" Then
                    If IsNothing(vRet) Then vRet = Split(m_GetTableConn, "||")
                    m_GetTableConn = vRet(0)
                    m_DBName = vRet(1)
                Else
                    Exit Sub
                End If
                ' The same names as 010501, each resolved through fn_TBName with third argument 0
                ' after the connection text has been parsed.
                ReDim sNewSQL(34)
                sNewSQL(0) = fn_TBName("Business", "", 0)
                sNewSQL(1) = fn_TBName("AccountYear", "", 0)
                sNewSQL(2) = fn_TBName("AccountPeriod", "", 0)
                sNewSQL(3) = fn_TBName("Customer", "", 0)
                sNewSQL(4) = fn_TBName("Department", "", 0)
                sNewSQL(5) = fn_TBName("Employee", "", 0)
                sNewSQL(6) = fn_TBName("Class1", "", 0)
                sNewSQL(7) = fn_TBName("Class2", "", 0)
                sNewSQL(8) = fn_TBName("Account", "", 0)
                sNewSQL(9) = fn_TBName("AccountDaily", "", 0)
                sNewSQL(10) = fn_TBName("Voucher", "", 0)
                sNewSQL(11) = fn_TBName("VoucherDetail", "", 0)
                sNewSQL(12) = fn_TBName("VoucherType", "", 0)
                sNewSQL(13) = fn_TBName("Operator", "", 0)
                sNewSQL(14) = fn_TBName("ItemType", "", 0)
                sNewSQL(15) = fn_TBName("ItemNature", "", 0)
                sNewSQL(16) = fn_TBName("Item", "", 0)
                sNewSQL(17) = fn_TBName("ItemUnit", "", 0)
                sNewSQL(18) = fn_TBName("Position", "", 0)
                sNewSQL(19) = fn_TBName("ActivityType", "", 0)
                sNewSQL(20) = fn_TBName("ItemActivity", "", 0)
                sNewSQL(21) = fn_TBName("ItemActivityDetail", "", 0)
                sNewSQL(22) = fn_TBName("ReceiptType", "", 0)
                sNewSQL(23) = fn_TBName("Tax", "", 0)
                sNewSQL(24) = fn_TBName("Currencys", "", 0)
                sNewSQL(25) = fn_TBName("ItemDaily2", "", 0)
                sNewSQL(26) = fn_TBName("ViewField", "", 0)
                sNewSQL(27) = fn_TBName("Salary", "", 0)
                sNewSQL(28) = fn_TBName("SalaryList", "", 0)
                sNewSQL(29) = fn_TBName("SalaryField", "", 0)
                sNewSQL(30) = fn_TBName("EmployeeType", "", 0)
                sNewSQL(31) = fn_TBName("FIXEDTYPE", "", 0)
                sNewSQL(32) = fn_TBName("FIXEDCARD", "", 0)
                sNewSQL(33) = fn_TBName("FIXEDALTER", "", 0)
                sNewSQL(34) = fn_TBName("FixedBalance", "", 0)


            ' Three codes share one nine-name literal list, with no connection parsing and no
            ' GetTabName call.
            Case "010801", "010802", "010803" '记账神器
                ReDim sNewSQL(8)
                sNewSQL(0) = "s_EnterPrise"
                sNewSQL(1) = "s_Accounts "
                sNewSQL(2) = "s_Period"
                sNewSQL(3) = "p_Class"
                sNewSQL(4) = "p_ClassItem"
                sNewSQL(5) = "p_Account "
                sNewSQL(6) = "g_Bal "
                sNewSQL(7) = "g_Voucher"
                sNewSQL(8) = "g_VoucherList"


        End Select
        ' Hands the array to the caller. For codes that reach here without any ReDim, v becomes
        ' Nothing, so callers must handle a missing list.
        v = sNewSQL
    End Sub

#End Region

End Class
