''' <summary>
''' Registers a fixed set of external functions from the pIBUDF module in an InterBase database and
''' manages the module file on disk. OnInit runs the cleanup first, dropping every declaration and
''' deleting any file copied earlier. It then copies the module into the given folder if it is
''' absent. OnAddUDF afterwards declares each function in turn. One P8Client instance runs every
''' statement, and its connection string is reassigned at the start of each public call.
''' </summary>
Public Class InterbaseInit
    ''' <summary>
    ''' Shared by all methods; whichever method ran last leaves its connection string and command
    ''' text here.
    ''' </summary>
    Private tmpP8 As New P8Client(DBExpand.eDataBaseType.eDB_InterBase)
    ''' <summary>
    ''' An empty string from Exec counts as success. The first non-empty result returns False, and
    ''' any functions declared before it stay declared; True means all nine statements succeeded.
    ''' </summary>
    Public Function OnAddUDF(ByVal sConn As String) As Boolean
        tmpP8.ConnectionString = sConn
        '开始添加函数
        Dim sSql As String
        ' Each fragment begins with a space so tokens stay apart once joined, e.g. "PFN_BOOL " + "
        ' CSTRING(80)...".
        sSql = "DECLARE EXTERNAL FUNCTION PFN_BOOL "
        sSql = sSql + " CSTRING(80) CHARACTER SET NONE "
        sSql = sSql + " RETURNS INTEGER "
        sSql = sSql + " BY VALUE "
        sSql = sSql + " ENTRY_POINT 'pfn_BOOL' "
        sSql = sSql + " MODULE_NAME 'pIBUDF'"
        tmpP8.CommandText = sSql
        If tmpP8.Exec() <> "" Then Return False

        sSql = "DECLARE EXTERNAL FUNCTION PFN_DC "
        sSql = sSql + " CSTRING(80) CHARACTER SET NONE "
        sSql = sSql + " RETURNS DOUBLE PRECISION "
        sSql = sSql + " BY VALUE "
        sSql = sSql + " ENTRY_POINT 'pfn_DC' "
        sSql = sSql + " MODULE_NAME 'pIBUDF'"
        tmpP8.CommandText = sSql
        If tmpP8.Exec() <> "" Then Return False

        sSql = "DECLARE EXTERNAL FUNCTION PFN_NVC "
        sSql = sSql + " CSTRING(80) CHARACTER SET NONE "
        sSql = sSql + " RETURNS CSTRING(80) "
        ' FREE_IT lets InterBase free the string buffer the routine returns, so this declaration
        ' omits BY VALUE.
        sSql = sSql + " FREE_IT "
        sSql = sSql + " ENTRY_POINT 'pfn_NVC' "
        sSql = sSql + " MODULE_NAME 'pIBUDF'"
        tmpP8.CommandText = sSql
        If tmpP8.Exec() <> "" Then Return False

        sSql = "DECLARE EXTERNAL FUNCTION PFN_NVN "
        sSql = sSql + " DOUBLE PRECISION "
        sSql = sSql + " RETURNS DOUBLE PRECISION "
        sSql = sSql + " BY VALUE "
        sSql = sSql + " ENTRY_POINT 'pfn_NVN' "
        sSql = sSql + " MODULE_NAME 'pIBUDF'"
        tmpP8.CommandText = sSql
        If tmpP8.Exec() <> "" Then Return False
        sSql = "DECLARE EXTERNAL FUNCTION PFN_ISNULL "
        sSql = sSql + " DOUBLE PRECISION "
        sSql = sSql + " RETURNS INTEGER "
        sSql = sSql + " BY VALUE "
        sSql = sSql + " ENTRY_POINT 'pfn_ISNULL' "
        sSql = sSql + " MODULE_NAME 'pIBUDF'"
        tmpP8.CommandText = sSql
        If tmpP8.Exec() <> "" Then Return False

        ' Takes three arguments, a string and two integers, which are comma-separated in the
        ' declaration.
        sSql = "DECLARE EXTERNAL FUNCTION PFN_SUBSTR "
        sSql = sSql + " CSTRING(80) CHARACTER SET NONE"
        sSql = sSql + " ,INTEGER"
        sSql = sSql + " ,INTEGER "
        sSql = sSql + " RETURNS CSTRING(80) "
        sSql = sSql + " FREE_IT "
        sSql = sSql + " ENTRY_POINT 'pfn_SUBSTR' "
        sSql = sSql + " MODULE_NAME 'pIBUDF'"
        tmpP8.CommandText = sSql
        If tmpP8.Exec() <> "" Then Return False
        ' The name has no trailing space, but the next fragment starts with one, giving
        ' "PFN_GETYEAR DATE".
        sSql = "DECLARE EXTERNAL FUNCTION PFN_GETYEAR"
        sSql = sSql + " DATE"
        sSql = sSql + " RETURNS INTEGER BY VALUE"
        sSql = sSql + " ENTRY_POINT 'pfn_GetYear'"
        sSql = sSql + " MODULE_NAME 'pIBUDF'"
        tmpP8.CommandText = sSql
        If tmpP8.Exec() <> "" Then Return False
        sSql = "DECLARE EXTERNAL FUNCTION PFN_GETMONTH"
        sSql = sSql + " DATE"
        sSql = sSql + " RETURNS INTEGER BY VALUE"
        sSql = sSql + " ENTRY_POINT 'pfn_GetMonth'"
        sSql = sSql + " MODULE_NAME 'pIBUDF'"
        tmpP8.CommandText = sSql
        If tmpP8.Exec() <> "" Then Return False
        sSql = "DECLARE EXTERNAL FUNCTION PFN_GETDAY"
        sSql = sSql + " DATE"
        sSql = sSql + " RETURNS INTEGER BY VALUE"
        sSql = sSql + " ENTRY_POINT 'pfn_GetDay'"
        sSql = sSql + " MODULE_NAME 'pIBUDF'"
        tmpP8.CommandText = sSql
        If tmpP8.Exec() <> "" Then Return False
        Return True
    End Function

    ''' <summary>
    ''' On Error Resume Next makes each DROP independent, so a function that was never declared (as
    ''' on a first run) is skipped and the remaining drops and the file deletion still run.
    ''' </summary>
    Private Sub OnClose(ByVal sConn As String) '//关闭时删除该函数
        On Error Resume Next
        tmpP8.ConnectionString = sConn
        tmpP8.CommandText = "DROP EXTERNAL FUNCTION PFN_BOOL"
        tmpP8.Exec()
        tmpP8.CommandText = "DROP EXTERNAL FUNCTION PFN_DC"
        tmpP8.Exec()
        tmpP8.CommandText = "DROP EXTERNAL FUNCTION PFN_NVC"
        tmpP8.Exec()
        tmpP8.CommandText = "DROP EXTERNAL FUNCTION PFN_NVN"
        tmpP8.Exec()
        tmpP8.CommandText = "DROP EXTERNAL FUNCTION PFN_SUBSTR"
        tmpP8.Exec()
        ' InterBase folds unquoted identifiers to upper case, so this lower-case name still
        ' matches PFN_ISNULL.
        tmpP8.CommandText = "DROP EXTERNAL FUNCTION pfn_ISNULL"
        tmpP8.Exec()
        tmpP8.CommandText = "DROP EXTERNAL FUNCTION PFN_GETYEAR"
        tmpP8.Exec()
        tmpP8.CommandText = "DROP EXTERNAL FUNCTION PFN_GETMONTH"
        tmpP8.Exec()
        tmpP8.CommandText = "DROP EXTERNAL FUNCTION PFN_GETDAY"
        tmpP8.Exec()
        ' Deletes the copy made by OnInit, then clears the path so a repeat cleanup has nothing
        ' recorded to delete.
        Kill(m_pIBUDF_FILE)
        m_pIBUDF_FILE = ""
    End Sub
    ''' <summary>
    ''' Full path of the copied module; OnInit sets it and OnClose deletes the file and clears it.
    ''' </summary>
    Private m_pIBUDF_FILE As String
    ''' <summary>
    ''' Cleanup always runs first, even when sUDFPath is empty, in which case nothing is copied
    ''' afterwards.
    ''' </summary>
    Public Sub OnInit(ByVal sUDFPath As String, ByVal sCon As String)
        On Error Resume Next
        OnClose(sCon)
        If sUDFPath = "" Then
            Exit Sub
        End If
        ' For example, a folder "UDF" yields "UDF\pIBUDF.dll".
        m_pIBUDF_FILE = sUDFPath & "\pIBUDF.dll"
        ' Dir returns "" when the file is missing, so an existing copy is kept; copy errors are
        ' swallowed by On Error Resume Next.
        If Dir(m_pIBUDF_FILE) = "" Then
            FileCopy(clsFile.GetSupportParentPath() & "\Support\InterBase\ibudf\pIBUDF.dll", m_pIBUDF_FILE)
        End If
    End Sub


End Class
