Imports System.Data

'**  消息： 0015202 -- 生成关键字时发生错误！
Public Class IDGenerator
    ''' <summary>
    ''' Reads the numbering rule for the site in sysParams(0) and the column ColID from TIDF.
    ''' </summary>
    Private Shared Function GetColIDData(ByVal SysParams As String(), ByVal ColID As String) As DataSet
        Dim SQL As String
        SQL = "SELECT IDF_PREFIX, IDF_SUFFIX, IDF_LENGTH, IDF_VALUE, IDF_STEP "
        SQL += " FROM TIDF "
        SQL += " WHERE IDF_SITE = '{0}' AND"
        SQL += " IDF_COL = '{1}' "
        SQL = String.Format(SQL, Replace(SysParams(0), "'", "''"), Replace(ColID, "'", "''"))
        Return dbutil.GetDataSet(SysParams, SQL)
    End Function

    Private Shared Function UpdateData(ByVal SysParams As String(), ByVal ColID As String, ByVal OldSequence As Integer, ByVal Sequence As Integer) As Boolean
        Dim SQL As String
        ' 处理各种关键字情况(新增、已有旧值等)，更新关键字
        SQL = "UPDATE TIDF"
        SQL += " SET IDF_VALUE  = {0} "
        SQL += " WHERE IDF_SITE = '{1}' AND"
        SQL += " IDF_COL = '{2}' AND"
        SQL += " IDF_VALUE = {3}"
        ' The update succeeds only if IDF_VALUE still equals the value read, so two requests
        ' cannot both claim the same number.
        SQL = String.Format(SQL, Sequence, Replace(SysParams(0), "'", "''"), Replace(ColID, "'", "''"), OldSequence)
        ' No row changes when another request moved IDF_VALUE on after it was read.
        Dim iRows As Integer = DBUtil.ExecuteSql(SysParams, SQL)
        ' More than one changed row means duplicate rule rows for this site and column.
        If iRows > 1 Then
            Throw New ACException(sysParams, "01.001.00008") '生成关键字时发生错误！
        End If
        Return iRows = 1
    End Function

    '功能：获得指定数据项的关键字
    Public Shared Function GenerateID(ByVal SysParams As String(), ByVal ColID As String) As String
        Dim ds As DataSet
        Dim length As Integer
        Dim prefix As String = String.Empty
        Dim suffix As String = String.Empty
        Dim step1 As Integer
        Dim icount As Integer

        ' These defaults apply when no rule row exists. The first ID is then 1+1=2, padded to
        ' "0002", and 2 is stored.
        step1 = 1
        length = 4
        icount = 1
        ' The loop repeats until the update wins or the insert stores a new row. Each pass
        ' re-reads the rule.
        Do
            ds = GetColIDData(SysParams, ColID)
            If ds.Tables(0).Rows.Count > 0 Then
                Dim dr As DataRow = ds.Tables(0).Rows(0)
                prefix = dr("IDF_PREFIX").ToString().Trim() '关键字前缀
                suffix = dr("IDF_SUFFIX").ToString().Trim() '关键字后缀
                step1 = Convert.ToInt32(dr("IDF_STEP").ToString().Trim()) '关键字步伐
                length = Convert.ToInt32(dr("IDF_LENGTH").ToString().Trim()) '关键字长度
                icount = Convert.ToInt32(dr("IDF_VALUE").ToString().Trim())

                ' The returned number is icount+step1, the same value just stored.
                If UpdateData(SysParams, ColID, icount, icount + step1) Then Exit Do
            Else
                ' A column without a rule gets one, with the table's default length and step, so
                ' the next call goes on from this value. When another request stored it first,
                ' nothing is inserted and the loop reads that row.
                Using conn As New SqlClient.SqlConnection(SysParams(2)), cmd As New SqlClient.SqlCommand("INSERT INTO TIDF (IDF_SITE, IDF_COL, IDF_VALUE) SELECT @site, @col, @value WHERE NOT EXISTS (SELECT 1 FROM TIDF WHERE IDF_SITE = @site AND IDF_COL = @col)", conn)
                    cmd.Parameters.AddWithValue("@site", SysParams(0))
                    cmd.Parameters.AddWithValue("@col", ColID)
                    cmd.Parameters.AddWithValue("@value", icount + step1)
                    conn.Open()
                    ' Zero inserted rows means another request created the row first, so the loop
                    ' reads it.
                    If cmd.ExecuteNonQuery() = 1 Then Exit Do
                End Using
            End If
        Loop

        Dim result As String = String.Empty
        If prefix.Trim() <> "" Then
            result += prefix.Trim()
        End If
        ' PadLeft only pads, never truncates. Prefix "A", value 41, step 1 and length 4 give
        ' "A0042".
        result += (icount + step1).ToString().PadLeft(length, "0"c)

        If suffix.Trim <> "" Then
            result += suffix.Trim
        End If
        Return result
    End Function
End Class
