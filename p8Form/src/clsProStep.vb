' Works out the total number of progress steps for an export run from the owning form's settings,
' reading that form's members by late binding. The count multiplies three things: the number of
' selected export file types plus one; the number of months, quarters or years in the form's year
' range; and the number of checked scheme leaves in the form's tree. Per-year month and quarter
' counts come from a form method found by reflection, falling back to 12 and 4.
Imports CommLib.clsMenu
Imports CommLib.clsComm
Imports CommLib.clsDealString
Imports CommLib.clsExportTran
Imports System.Windows.Forms
Imports System.Data
Public Class clsProStep
    Private iAcctCount As Integer = 0
    Dim TVItems As Object

    Dim baseForm As Object
    Public Sub New(ByVal _baseForm As Object)
        ' Any failure, such as no control named TVItems, jumps to the end and leaves the fields
        ' unset.
        On Error GoTo Err

        baseForm = _baseForm
        TVItems = _baseForm.Controls.Find("TVItems", True)(0)
        strOnGetPeriodCount = "OnGetPeriodCount"

Err:
    End Sub
    ''' <summary>
    ''' Name of the public form method looked up by reflection; an empty name makes OnGetPeriodCount
    ''' return the defaults.
    ''' </summary>
    Dim strOnGetPeriodCount As String

    Private Function OnGetPeriodCount(ByVal iYear As Integer) As ArrayList
        '返回： 0: 生成月数 1:生成季数
        Dim arr As New ArrayList

        On Error GoTo Err
        arr.Add(12)
        arr.Add(4)
        If strOnGetPeriodCount = "" Then
            Return arr
        End If

        ' GetMethod with only a name finds public methods only; if none is found, the defaults of
        ' 12 months and 4 quarters are returned.
        Dim _method As System.Reflection.MethodInfo = baseForm.GetType.GetMethod(strOnGetPeriodCount)
        If _method Is Nothing Then
            arr.Clear()
            arr.Add(12)
            arr.Add(4)
            Return arr
        End If

        arr.Clear()
        ' The form method is expected to return the period count at index 0 and the beginning
        ' period at index 1, which OnCalcPeriodCount turns into month and quarter counts.
        arr = _method.Invoke(baseForm, New Object() {iYear})
        arr = OnCalcPeriodCount(arr(0), arr(1))
Err:
        ' Both the normal path and an error reach this return, so an error hands back whatever arr
        ' held at that moment.
        Return arr

    End Function

    ''' <summary>
    ''' Example: starting at period 4 with 6 periods gives 6 months. The first quarter end is 6 and
    ''' the last period 4+6-1=9 maps to 9, so (9-6)/3+1 = 2 quarters.
    ''' </summary>
    Private Function OnCalcPeriodCount(ByVal lPeriodCount As Integer, ByVal BegPeriod As Integer) As ArrayList
        Dim arr As New ArrayList
        Dim i As Integer
        Dim toPeriod As Integer
        Dim fromSeason As Integer
        Dim toSeason As Integer
        Dim SeasonCount As Integer
        Dim PeriodCount As Integer

        fromSeason = 0
        SeasonCount = 0



        If BegPeriod <= 0 Then BegPeriod = 1
        If lPeriodCount <= 0 Then lPeriodCount = 12


        ' The loop runs lPeriodCount times, so PeriodCount ends equal to lPeriodCount.
        For i = BegPeriod To lPeriodCount + BegPeriod - 1
            PeriodCount = PeriodCount + 1
        Next

        If BegPeriod <= 3 Then
            fromSeason = 3
        ElseIf BegPeriod <= 6 Then
            fromSeason = 6
        ElseIf BegPeriod <= 9 Then
            fromSeason = 9
        Else
            fromSeason = 12
        End If

        ' The sum minus one is the last period, and each bucket is named by its quarter's end
        ' month.
        If BegPeriod + lPeriodCount - 1 <= 3 Then
            toSeason = 3
        ElseIf BegPeriod + lPeriodCount - 1 <= 6 Then
            toSeason = 6
        ElseIf BegPeriod + lPeriodCount - 1 <= 9 Then
            toSeason = 9
        Else
            toSeason = 12
        End If

        ' At least one period is always counted, so the end bucket is never below the start bucket
        ' and the difference divides exactly. A last period past month 12 still lands in bucket
        ' 12: begin 10 with 12 periods gives (12-12)/3+1 = 1.
        SeasonCount = (toSeason - fromSeason) / 3 + 1

        arr.Add(PeriodCount)
        arr.Add(SeasonCount)
        Return arr

    End Function

    Public Function OnGetSetp() As Integer
        Dim IReturn As Integer = 0
        Dim SetpEach As Integer = 0
        Dim sumPeriodCount As Integer = 0       '总期数
        Dim sumSeasonCount As Integer = 0       '总季数

        Dim sumCount As Integer = 0
        Dim i As Integer
        Dim arrPeroid As ArrayList

        ' Example: 6 matched file types give 7; monthly format over two years of 12 months gives
        ' 7*24 = 168, and 3 checked schemes give 504.
        Dim StepCount As Integer = xGetStepValues() + 1
        Dim iExpPrg As Integer = 0
        ' OnGetAcctCount adds to this field while it recurses, so the field must be reset before
        ' each walk.
        iAcctCount = 0
        Call OnGetAcctCount(TVItems)  '先获取写了多少方案
        IReturn = iAcctCount '方案数
        For i = baseForm.iBegYear To baseForm.iEndYear

            sumCount += 1
            arrPeroid = OnGetPeriodCount(i) '获取每年的期数和季度数
            sumPeriodCount += arrPeroid(0) '累加期数
            sumSeasonCount += arrPeroid(1) '累加季数
        Next
        If baseForm.m_CurCollectFormat = eCollectFormat.Month Then
            StepCount = StepCount * sumPeriodCount
        ElseIf baseForm.m_CurCollectFormat = eCollectFormat.Quarter Then
            StepCount = StepCount * sumSeasonCount
        ElseIf baseForm.m_CurCollectFormat = eCollectFormat.Year Then
            ' Year format multiplies by the number of years in the range; Period format leaves the
            ' count unchanged.
            If sumCount <> 0 Then StepCount = StepCount * sumCount '*Count '调整步长
        ElseIf baseForm.m_CurCollectFormat = eCollectFormat.Period Then
            StepCount = StepCount * 1
        End If


        ' With no checked schemes the multiplier is skipped, so the total is not set to zero.
        If IReturn <> 0 Then StepCount = StepCount * IReturn
        Return StepCount
    End Function

    Private Function xGetStepValues() As Integer
        '获取每个方案的生成步长
        Dim Count As Integer
        Dim arrNew As New ArrayList
        Dim arr As ArrayList = baseForm.mArrExportInfo
        Dim i As Integer
        If arr.Contains(eExportInfo.iExportInfo_Fin) Then

            arrNew.Add(Val(eExportFileType.iExportPeriod))
            arrNew.Add(Val(eExportFileType.iExportProjectType))
            arrNew.Add(Val(eExportFileType.iExportProject))
            arrNew.Add(Val(eExportFileType.iExportAccount))
            arrNew.Add(Val(eExportFileType.iExportGLBal))
            arrNew.Add(Val(eExportFileType.iExportGLVoucher))
        End If

        If arr.Contains(eExportInfo.iExportInfo_Inv) Then
            arrNew.Add(Val(eExportFileType.iExportICCate))
            arrNew.Add(Val(eExportFileType.iExportICType))
            arrNew.Add(Val(eExportFileType.iExportICItem))
            arrNew.Add(Val(eExportFileType.iExportICStock))
            arrNew.Add(Val(eExportFileType.iExportICBussType))
            arrNew.Add(Val(eExportFileType.iExportICBal))
            arrNew.Add(Val(eExportFileType.iExportICList))
            arrNew.Add(Val(eExportFileType.iExportIC_Buy))
            arrNew.Add(Val(eExportFileType.iExportIC_Sale))
        End If
        If arr.Contains(eExportInfo.iExportInfo_Wag) Then
            arrNew.Add(Val(eExportFileType.iExportWage))
        End If

        If arr.Contains(eExportInfo.iExportInfo_FA) Then
            arrNew.Add(Val(eExportFileType.iExportFA_Cate))
            arrNew.Add(Val(eExportFileType.iExportFA_Card))
            arrNew.Add(Val(eExportFileType.iExportFA_Depreciation))
        End If

        Count = arrNew.Count
        For i = 0 To arrNew.Count - 1
            ' ArrayList.Contains compares with Equals, so the form's list must hold the same Val
            ' results (Doubles) for a candidate to count as selected.
            If baseForm.mclsExportFileType.mArrExportFileType.Contains(Val(arrNew(i))) = False Then Count -= 1
        Next
        Return Count
    End Function

    Private Function OnGetAcctCount(ByVal e As Object) As Boolean
        Dim subNode As TreeNode
        For Each subNode In e.Nodes
            ' Only checked leaf nodes tagged with a DataRow count as schemes; any other node,
            ' checked or not, is searched for such leaves below it.
            If subNode.Checked = True AndAlso subNode.Nodes.Count = 0 AndAlso subNode.Tag.GetType Is GetType(DataRow) Then
                iAcctCount += 1
            Else
                OnGetAcctCount(subNode)
            End If
        Next
    End Function

End Class
