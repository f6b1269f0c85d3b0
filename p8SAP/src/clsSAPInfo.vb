''' <summary>
''' Reads SAP tables through the RFC_READ_TABLE function module, either into an in-memory array or
''' out to a comma-separated text file. xCreateTableObject builds a fixed list of table names, field
''' lists and where-clause rows from the given m_MANDT, m_BUKRS, m_SPRAS and year values. xGetRfcVar
''' and xExportFile each take one table name with optional zero-based where and field arrays. They
''' set the table name, the "|" delimiter, the FIELDS rows and the OPTIONS rows, then call the
''' module. xGetRfcVar creates its own function object from a connection and hands back the raw
''' DATA. xExportFile reuses a function object passed in, clears its tables first, and splits each
''' DATA row on the delimiter into quoted columns.
''' </summary>
Public Class clsSAPInfo
   ''' <summary>
   ''' Separator for the fields in each DATA row. It is sent to SAP as DELIMITER and used again by
   ''' xExportFile to split rows, so both uses always get the same character.
   ''' </summary>
   Public Const strSeperator = "|"
   ''' <summary>
   ''' Filled by xCreateTableObject as an 18 by 3 table: table name, field names separated by runs
   ''' of spaces, and where-clause pieces (an array or Nothing).
   ''' </summary>
   Dim vObject

   ''' <summary>
   ''' Returns the number of DATA rows read and puts the raw row data in v. It returns 0 when the
   ''' table name is empty, when no rows come back, when the call fails (sErr gets the exception) or
   ''' on a runtime error (sErr gets its description).
   ''' </summary>
   Public Function xGetRfcVar(ByRef v As Object, oConn As Object, sTableName As String, ByRef sErr As String, ByRef iUnCode As Long, Optional vWhere As Object = Nothing, Optional vField As Object = Nothing) As Long
      On Error GoTo L0
      Dim RFC_READ_TABLE, BAPIReturn, rs, Exports, Delimiter, options, fields
      Dim i As Integer

      xGetRfcVar = 0

      If sTableName = "" Then Exit Function
      ' iUnCode picks the COM class: 0 selects Sap.Functions, and any other value selects the
      ' unicode variant.
      If iUnCode = 0 Then
         RFC_READ_TABLE = CreateObject("Sap.Functions")
      Else
         RFC_READ_TABLE = CreateObject("Sap.Functions.unicode")
      End If

      RFC_READ_TABLE.Connection = oConn
      BAPIReturn = RFC_READ_TABLE.Add("RFC_READ_TABLE")

      Exports = BAPIReturn.Exports("QUERY_TABLE")
      Delimiter = BAPIReturn.Exports("DELIMITER")
      options = BAPIReturn.Tables("OPTIONS")
      rs = BAPIReturn.Tables("DATA")
      fields = BAPIReturn.Tables("FIELDS")

      Exports.Value = sTableName
      Delimiter.Value = strSeperator
      ' Without a field list no FIELDS rows are added. The loop is one-based because the SAP table
      ' rows start at 1, so row i takes array element i - 1.
      If TypeName(vField) <> "Nothing" And TypeName(vField) <> "Empty" Then
         For i = 1 To UBound(vField) + 1
            fields.AppendRow
            fields(i, "FIELDNAME") = vField(i - 1)
         Next
      End If

      ' The same index shift applies here: element 0 fills OPTIONS row 1, and an absent vWhere
      ' sends no filter at all.
      If TypeName(vWhere) <> "Nothing" And TypeName(vWhere) <> "Empty" Then
         For i = 1 To UBound(vWhere) + 1
            options.AppendRow()
            options(i, "TEXT") = vWhere(i - 1)   '若要大于00000005，you must write ">00000005"  !!!. 这不是 sql语句
         Next
      End If

      ' When Call reports failure, its Exception value goes to sErr and v is left untouched, as it
      ' also is when zero rows come back.
      If BAPIReturn.Call Then
         If rs.rowcount > 0 Then
            ReDim v(rs.rowcount)
            v = rs.Data
            xGetRfcVar = rs.rowcount
         End If
      Else
         sErr = BAPIReturn.Exception
      End If

      Exit Function
L0:
      sErr = Err.Description
   End Function


   ''' <summary>
   ''' Builds the fixed read plan as one row per table. Each row holds the table name, its field
   ''' names and its where-clause pieces, all built from the given values and iYear.
   ''' </summary>
   Public Function xCreateTableObject(m_MANDT As String, m_BUKRS As String, m_SPRAS As String,
      iYear As Long, iBegPeriod As Long, iEndPeriod As Long, bIsR3 As Boolean) As Object
      Dim i As Integer, pAryItem, retObj

      retObj = Nothing

      ' Single quotes are doubled so that a value containing a quote stays inside its quoted
      ' literal in the where text. The parameters are ByVal, so the caller's strings are not
      ' changed.
      m_MANDT = Replace(m_MANDT, "'", "''")
      m_BUKRS = Replace(m_BUKRS, "'", "''")
      m_SPRAS = Replace(m_SPRAS, "'", "''")

      ' Eighteen rows (0 to 17) are filled in order. i starts at 0 and is bumped before each later
      ' row, so BKPF is row 0 and BSEG row 17 whichever bIsR3 branch runs.
      ReDim vObject(17, 2)

      '-------------------------------- nTables_bs --------------------
      pAryItem = New Object(2) {}
      ' Pieces after the first start with "and", so the OPTIONS rows read as one condition when
      ' sent in order. GJAHR is compared unquoted here, while RYEAR below is quoted.
      pAryItem(0) = "MANDT = '" & m_MANDT & "'"
      pAryItem(1) = "and GJAHR = " & iYear & ""
      pAryItem(2) = "and BUKRS = '" & m_BUKRS & "' and BSTAT <> 'S' "
      vObject(i, 0) = "BKPF"
      vObject(i, 1) = "BUDAT   MONAT   BLART   BELNR   BKTXT   USNAM   MANDT   BUKRS   GJAHR   BSTAT"
      vObject(i, 2) = pAryItem

      ' bIsR3 chooses the totals table for row 1: GLT0 filtered on BUKRS, or FAGLFLEXT filtered on
      ' RBUKRS. Both read the same HSLVT and HSL01 to HSL16 columns.
      If bIsR3 Then
         pAryItem = New Object(1) {}
         i += 1
         pAryItem(0) = "BUKRS = '" & m_BUKRS & "'"
         pAryItem(1) = "and RCLNT = '" & m_MANDT & "' and RYEAR = '" & iYear & "'"
         vObject(i, 0) = "GLT0"
         vObject(i, 1) = "RACCT   HSLVT   RCLNT   BUKRS   RRCTY   RYEAR   RLDNR   HSL01   HSL02"
         vObject(i, 1) = vObject(i, 1) & "   HSL03   HSL04   HSL05   HSL06   HSL07   HSL08"
         vObject(i, 1) = vObject(i, 1) & "   HSL09   HSL10   HSL11   HSL12   HSL13   HSL14   HSL15   HSL16"
         vObject(i, 2) = pAryItem
      Else
         pAryItem = New Object(1) {}
         i += 1
         pAryItem(0) = "RBUKRS = '" & m_BUKRS & "'"
         pAryItem(1) = "and RCLNT = '" & m_MANDT & "' and RYEAR = '" & iYear & "'"
         vObject(i, 0) = "FAGLFLEXT"
         vObject(i, 1) = "RCLNT   RBUKRS   RRCTY   RYEAR   RACCT   HSLVT   HSL01   HSL02"
         vObject(i, 1) = vObject(i, 1) & "   HSL03   HSL04   HSL05   HSL06   HSL07   HSL08"
         vObject(i, 1) = vObject(i, 1) & "   HSL09   HSL10   HSL11   HSL12   HSL13   HSL14   HSL15   HSL16"
         vObject(i, 2) = pAryItem
      End If

      '-------------------------------- nTables_ct --------------------
      pAryItem = New Object(0) {}
      i += 1
      pAryItem(0) = "MANDT = '" & m_MANDT & "'"
      vObject(i, 0) = "KNA1"
      vObject(i, 1) = "MANDT   KUNNR   NAME1"
      vObject(i, 2) = pAryItem

      pAryItem = New Object(1) {}
      i += 1
      pAryItem(0) = "MANDT = '" & m_MANDT & "'"
      pAryItem(1) = "and BUKRS = '" & m_BUKRS & "'"
      vObject(i, 0) = "KNB1"
      vObject(i, 1) = "MANDT   KUNNR   BUKRS   AKONT"
      vObject(i, 2) = pAryItem

      pAryItem = New Object(2) {}
      i += 1
      pAryItem(0) = "MANDT = '" & m_MANDT & "'"
      pAryItem(1) = "and GJAHR = " & iYear & ""
      pAryItem(2) = "and BUKRS = '" & m_BUKRS & "'"
      vObject(i, 0) = "KNC1_S"
      vObject(i, 1) = "MANDT   KUNNR   BUKRS   GJAHR   UMSAV   UM01S"
      vObject(i, 1) = vObject(i, 1) & "   UM02S   UM03S   UM04S   UM05S   UM06S   UM07S"
      vObject(i, 1) = vObject(i, 1) & "   UM08S   UM09S   UM10S   UM11S   UM12S   UM13S"
      vObject(i, 1) = vObject(i, 1) & "   UM14S   UM15S   UM16S"
      vObject(i, 2) = pAryItem

      pAryItem = New Object(2) {}
      i += 1
      pAryItem(0) = "MANDT = '" & m_MANDT & "'"
      pAryItem(1) = "and GJAHR = " & iYear & ""
      pAryItem(2) = "and BUKRS = '" & m_BUKRS & "'"
      vObject(i, 0) = "KNC1_H"
      vObject(i, 1) = "MANDT   KUNNR   BUKRS   GJAHR   UMSAV   UM01H"
      vObject(i, 1) = vObject(i, 1) & "   UM02H   UM03H   UM04H   UM05H   UM06H   UM07H"
      vObject(i, 1) = vObject(i, 1) & "   UM08H   UM09H   UM10H   UM11H   UM12H   UM13H"
      vObject(i, 1) = vObject(i, 1) & "   UM14H   UM15H   UM16H"
      vObject(i, 2) = pAryItem

      '-------------------------------- nTables_gys --------------------
      pAryItem = New Object(0) {}
      i += 1
      pAryItem(0) = "MANDT = '" & m_MANDT & "'"
      vObject(i, 0) = "LFA1"
      vObject(i, 1) = "MANDT   NAME1   LIFNR"
      vObject(i, 2) = pAryItem

      pAryItem = New Object(1) {}
      i += 1
      pAryItem(0) = "MANDT = '" & m_MANDT & "'"
      pAryItem(1) = "and BUKRS = '" & m_BUKRS & "'"
      vObject(i, 0) = "LFB1"
      vObject(i, 1) = "MANDT   BUKRS   LIFNR   AKONT"
      vObject(i, 2) = pAryItem

      pAryItem = New Object(2) {}
      i += 1
      pAryItem(0) = "MANDT = '" & m_MANDT & "'"
      pAryItem(1) = "and GJAHR = " & iYear & ""
      pAryItem(2) = "and BUKRS = '" & m_BUKRS & "'"
      vObject(i, 0) = "LFC1_H"
      vObject(i, 1) = "MANDT   BUKRS   LIFNR   GJAHR   UMSAV   UM01H"
      vObject(i, 1) = vObject(i, 1) & "   UM02H   UM03H   UM04H   UM05H   UM06H   UM07H"
      vObject(i, 1) = vObject(i, 1) & "   UM08H   UM09H   UM10H   UM11H   UM12H   UM13H"
      vObject(i, 1) = vObject(i, 1) & "   UM14H   UM15H   UM16H"
      vObject(i, 2) = pAryItem

      pAryItem = New Object(2) {}
      i += 1
      pAryItem(0) = "MANDT = '" & m_MANDT & "'"
      pAryItem(1) = "and GJAHR = " & iYear & ""
      pAryItem(2) = "and BUKRS = '" & m_BUKRS & "'"
      vObject(i, 0) = "LFC1_S"
      vObject(i, 1) = "MANDT   BUKRS   LIFNR   GJAHR   UMSAV   UM01S"
      vObject(i, 1) = vObject(i, 1) & "   UM02S   UM03S   UM04S   UM05S   UM06S   UM07S"
      vObject(i, 1) = vObject(i, 1) & "   UM08S   UM09S   UM10S   UM11S   UM12S   UM13S"
      vObject(i, 1) = vObject(i, 1) & "   UM14S   UM15S   UM16S"
      vObject(i, 2) = pAryItem

      '-------------------------------- nTables_kmk --------------------
      pAryItem = New Object(0) {}
      i += 1
      pAryItem(0) = "MANDT = '" & m_MANDT & "'"
      vObject(i, 0) = "SKA1"
      vObject(i, 1) = "MANDT   KTOPL   SAKNR   XBILK   GVTYP"
      vObject(i, 2) = pAryItem

      pAryItem = New Object(1) {}
      i += 1
      pAryItem(0) = "MANDT = '" & m_MANDT & "'"
      pAryItem(1) = "and SPRAS = '" & m_SPRAS & "'"
      vObject(i, 0) = "SKAT"
      vObject(i, 1) = "MANDT   KTOPL   SPRAS   SAKNR   TXT50"
      vObject(i, 2) = pAryItem

      pAryItem = New Object(1) {}
      i += 1
      pAryItem(0) = "MANDT = '" & m_MANDT & "'"
      pAryItem(1) = "and BUKRS = '" & m_BUKRS & "'"
      vObject(i, 0) = "SKB1"
      vObject(i, 1) = "MANDT   BUKRS   SAKNR   MITKZ"
      vObject(i, 2) = pAryItem

      '-------------------------------- kzInfos --------------------
      pAryItem = New Object(0) {}
      i += 1
      pAryItem(0) = "MANDT = '" & m_MANDT & "'"
      vObject(i, 0) = "T000"
      vObject(i, 1) = "MANDT   MTEXT"
      vObject(i, 2) = pAryItem

      pAryItem = New Object(0) {}
      i += 1
      ' T001 is filtered on m_BUKRS alone, with no m_MANDT piece.
      pAryItem(0) = "BUKRS = '" & m_BUKRS & "'"
      vObject(i, 0) = "T001"
      vObject(i, 1) = "MANDT   BUKRS   BUTXT   KTOPL   SPRAS"
      vObject(i, 2) = pAryItem

      ' T002 gets no filter; Nothing in column 2 makes both readers skip their OPTIONS loop.
      i += 1
      vObject(i, 0) = "T002"
      vObject(i, 1) = "SPRAS   LAISO"
      vObject(i, 2) = Nothing

      pAryItem = New Object(0) {}
      i += 1
      pAryItem(0) = "MANDT = '" & m_MANDT & "'"
      vObject(i, 0) = "T004"
      vObject(i, 1) = "MANDT   KTOPL   SAKLN"
      vObject(i, 2) = pAryItem

      '-------------------------------- ConAccount --------------------
      pAryItem = New Object(2) {}
      i += 1
      pAryItem(0) = "MANDT = '" & m_MANDT & "'"
      pAryItem(1) = "and BUKRS = '" & m_BUKRS & "'"
      pAryItem(2) = "and GJAHR = " & iYear & ""
      vObject(i, 0) = "BSEG"
      vObject(i, 1) = "MANDT   BUKRS   GJAHR   BELNR   HKONT   KUNNR   SGTXT   SHKZG   DMBTR"
      vObject(i, 2) = pAryItem

      retObj = vObject
      Return retObj

   End Function

   ''' <summary>
   ''' Appends one table's rows to sFile as quoted, comma-separated lines and returns how many DATA
   ''' rows were read. It returns 0 on an empty table name, a failed call or a runtime error, with
   ''' sErr set in the last two cases. RFC_READ_TABLE must already expose the module's Exports,
   ''' Tables, Call and Exception members.
   ''' </summary>
   Public Function xExportFile(sFile As String, RFC_READ_TABLE As Object, sTableName As String, ByRef sErr As String,
   pAvi As SysProg.AsyncHelper, Optional vWhere As Object = Nothing, Optional vField As Object = Nothing, Optional iType As Long = 99) As Long
      On Error GoTo L0

      Dim i As Long, iRem As Long, f As Long, iRow As Long, iCol As Long
      Dim Exports, Delimiter, rs, options, fields
      Dim STRLINE As String

      sErr = ""
      Dim oWriter As System.IO.StreamWriter
      xExportFile = 0
      If sTableName = "" Then Exit Function
      ' The file is opened for appending, so earlier contents stay and several tables can be
      ' written into one file.
      oWriter = New System.IO.StreamWriter(sFile, True, System.Text.Encoding.Default)

      Exports = RFC_READ_TABLE.Exports("QUERY_TABLE")
      Delimiter = RFC_READ_TABLE.Exports("DELIMITER")
      options = RFC_READ_TABLE.Tables("OPTIONS")
      rs = RFC_READ_TABLE.Tables("DATA")
      fields = RFC_READ_TABLE.Tables("FIELDS")

      ' The function object may still carry OPTIONS and FIELDS rows from an earlier call; clearing
      ' them keeps old filters and columns out of this read.
      options.rows.RemoveAll
      fields.rows.RemoveAll

      Exports.Value = sTableName
      Delimiter.Value = strSeperator

      ' With a field list, the quoted, comma-joined names are written as a header line. f holds
      ' the index of the last field, and each DATA row is checked against it.
      If TypeName(vField) <> "Nothing" And TypeName("vField") <> "Empty" Then
         f = UBound(vField)
         STRLINE = ""
         For i = 1 To UBound(vField) + 1
            fields.AppendRow
            fields(i, "FIELDNAME") = vField(i - 1)
            If STRLINE = "" Then
               STRLINE = """" & vField(i - 1) & """"
            Else
               STRLINE = STRLINE & ",""" & vField(i - 1) & """"
            End If
         Next
         oWriter.WriteLine(STRLINE)
      End If

      If TypeName(vWhere) <> "Nothing" And TypeName("vWhere") <> "Empty" Then
         For i = 1 To UBound(vWhere) + 1
            options.AppendRow()
            options(i, "TEXT") = vWhere(i - 1)
         Next
      End If

      ' BSEG and BKPF are read in iType + 1 passes, each adding one row that keeps only BELNR
      ' values ending in the pass number. iType 9, 99 and 999 give one, two or three digits, and
      ' any other value gives four. For example, iType 99 runs i from 0 to 99, and pass 7 adds
      ' "and BELNR like '%07'".
      If sTableName = "BSEG" Or sTableName = "BKPF" Then
         For i = 0 To iType
            options.AppendRow()
            If iType = 9 Then
               options(UBound(vWhere) + 2, "TEXT") = "and BELNR like '%" & Format(i, "0") & "'"
            ElseIf iType = 99 Then
               options(UBound(vWhere) + 2, "TEXT") = "and BELNR like '%" & Format(i, "00") & "'"
            ElseIf iType = 999 Then
               options(UBound(vWhere) + 2, "TEXT") = "and BELNR like '%" & Format(i, "000") & "'"
            Else
               options(UBound(vWhere) + 2, "TEXT") = "and BELNR like '%" & Format(i, "0000") & "'"
            End If

            ' DATA is cleared before each call so that rowcount and the rows below belong to this
            ' pass only; iRem adds them up over all passes.
            rs.rows.RemoveAll()
            ' A failed call in a pass ends the export: sErr holds the RFC exception and the
            ' function returns 0.
            If RFC_READ_TABLE.Call Then
               If rs.rowcount > 0 Then
                  iRem += rs.rowcount
                  pAvi.SetTipText("正在导出" & sTableName & "数据" & iRem)
                  For iRow = 1 To rs.rowcount
                     ' A row that matches the field list splits into f + 1 pieces. Fewer pieces
                     ' are padded with quoted spaces: with f = 2, "a|b" gives "a","b"," ". More
                     ' pieces mean a value held the separator, so everything from piece f on is
                     ' joined without it into the last column: "a|b|c|d" gives "a","b","cd".
                     If UBound(Split(rs(iRow, 1), strSeperator)) = f Then
                        STRLINE = ""
                        For iCol = 0 To UBound(Split(rs(iRow, 1), strSeperator))
                           If iCol = 0 Then
                              STRLINE = """" & CommLib.clsComm.xFormat(Split(rs(iRow, 1), strSeperator)(iCol), CommLib.clsComm.iDataFormat.iString, Nothing, 0) & """"
                           Else
                              STRLINE = STRLINE & ",""" & CommLib.clsComm.xFormat(Split(rs(iRow, 1), strSeperator)(iCol), CommLib.clsComm.iDataFormat.iString, Nothing, 0) & """"
                           End If
                        Next
                     ElseIf UBound(Split(rs(iRow, 1), strSeperator)) > f Then
                        STRLINE = ""
                        For iCol = 0 To UBound(Split(rs(iRow, 1), strSeperator))
                           If iCol = 0 Then
                              STRLINE = """" & CommLib.clsComm.xFormat(Split(rs(iRow, 1), strSeperator)(iCol), CommLib.clsComm.iDataFormat.iString, Nothing, 0) & """"
                           ElseIf iCol < f Then
                              STRLINE = STRLINE & ",""" & CommLib.clsComm.xFormat(Split(rs(iRow, 1), strSeperator)(iCol), CommLib.clsComm.iDataFormat.iString, Nothing, 0) & """"
                           ElseIf iCol = f Then
                              STRLINE = STRLINE & ",""" & CommLib.clsComm.xFormat(Split(rs(iRow, 1), strSeperator)(iCol), CommLib.clsComm.iDataFormat.iString, Nothing, 0)
                           Else
                              STRLINE = STRLINE & CommLib.clsComm.xFormat(Split(rs(iRow, 1), strSeperator)(iCol), CommLib.clsComm.iDataFormat.iString, Nothing, 0)
                           End If
                        Next
                        STRLINE = STRLINE & """"
                     Else
                        STRLINE = ""
                        For iCol = 0 To f
                           If iCol = 0 Then
                              STRLINE = """" & CommLib.clsComm.xFormat(Split(rs(iRow, 1), strSeperator)(iCol), CommLib.clsComm.iDataFormat.iString, Nothing, 0) & """"
                           ElseIf iCol > UBound(Split(rs(iRow, 1), strSeperator)) Then
                              STRLINE = STRLINE & ",""" & " " & """"
                           Else
                              STRLINE = STRLINE & ",""" & CommLib.clsComm.xFormat(Split(rs(iRow, 1), strSeperator)(iCol), CommLib.clsComm.iDataFormat.iString, Nothing, 0) & """"
                           End If
                        Next
                     End If
                     oWriter.WriteLine(STRLINE)
                  Next
               End If
            Else
               sErr = RFC_READ_TABLE.Exception()
               oWriter.Flush()
               oWriter.Close()
               oWriter = Nothing
               Exit Function
            End If
            ' Removing row 4 drops this pass's BELNR filter before the next pass appends its own.
            ' This lines up with the appended row at UBound(vWhere) + 2 only when vWhere has three
            ' elements, as the BKPF and BSEG rows from xCreateTableObject do.
            options.rows.Remove(4)
            ' Progress gets the total pass count and the number of passes finished. The writer is
            ' then closed and reopened in append mode, so each finished pass is written out to the
            ' file.
            pAvi.SetProgressValue(iType + 1, i + 1)
            oWriter.Flush()
            oWriter.Close()
            oWriter = New System.IO.StreamWriter(sFile, True, System.Text.Encoding.Default)
         Next
      Else
         ' Other tables are read in a single call. Each DATA row becomes a line by turning every
         ' separator into "," and quoting both ends, so "a|b" gives "a","b". This path has no
         ' column-count check, padding or formatting.
         If RFC_READ_TABLE.Call Then
            If rs.rowcount > 0 Then
               pAvi.SetTipText("正在导出" & sTableName & "数据" & rs.rowcount)
               iRem = rs.rowcount
               For iRow = 1 To rs.rowcount
                  STRLINE = ""
                  STRLINE = """" & Replace(rs(iRow, 1), strSeperator, """,""") & """"
                  oWriter.WriteLine(STRLINE)
               Next
            End If
         Else
            sErr = RFC_READ_TABLE.Exception()
            oWriter.Flush()
            oWriter.Close()
            oWriter = Nothing
            Exit Function
         End If
      End If

      ' Clearing DATA leaves the reused function object without this table's rows. iRem is then
      ' the total row count over all passes.
      rs.rows.RemoveAll
      xExportFile = iRem

      oWriter.Flush()
      oWriter.Close()
      oWriter = Nothing
      Exit Function
' On a runtime error the return value stays 0, DATA is cleared if it was reached, and the writer
' is closed so the file is not left open.
L0:
      sErr = Err.Description
      If Not rs Is Nothing Then rs.rows.RemoveAll
      If Not oWriter Is Nothing Then
         oWriter.Flush()
         oWriter.Close()
      End If
      oWriter = Nothing

      sErr = Err.Description
   End Function

End Class
