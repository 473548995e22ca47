Imports System.Windows.Forms
Imports Xunit

' X1, X2: EXAPPLY's delivery notes from a grid's current row.
Public Class ExApplyTests

    ''' <summary>
    ''' Builds a four-row bill grid on a shown form and makes row current the current row, which
    ''' both bill builders read.
    ''' </summary>
    Private Shared Function Grid(ByVal form As Form, ByVal current As Integer) As DataGridView
        Dim dt As New DataTable()
        ' These are 24 column names, and each row string below splits into 24 values in the same
        ' order.
        For Each c As String In "单据号 单据日期 生效日期 打印日期 接收仓代码 接收仓名称 发出仓代码 发出仓名称 大类号 大类名 品牌名 小类号 小类名 尺码组 款号 款名 颜色 数量 零售价 金额小计 备注 制单人 操作员 复核人".Split(" "c)
            dt.Columns.Add(c)
        Next
        ' Rows 0, 2 and 3 belong to bill F1 and row 1 to bill F2. Rows 0 and 2 share category 1 上衣
        ' 金牌 11 衬衫 S, while row 3 is in category 2 裤子 银牌.
        dt.Rows.Add("F1 d1 e1 p1 K1 东店 C1 总仓 1 上衣 金牌 11 衬衫 S A1 白衫 白 10 99 990 无 张 李 王".Split(" "c))
        dt.Rows.Add("F2 d2 e2 p2 K2 西店 C1 总仓 2 裤子 银牌 21 长裤 M B1 长裤 蓝 5 199 995 急 张 李 王".Split(" "c))
        dt.Rows.Add("F1 d1 e1 p1 K1 东店 C1 总仓 1 上衣 金牌 11 衬衫 S A2 条衫 蓝 4 129 516 无 张 李 王".Split(" "c))
        dt.Rows.Add("F1 d1 e1 p1 K1 东店 C1 总仓 2 裤子 银牌 21 长裤 M B2 短裤 灰 3 59 177 无 张 李 王".Split(" "c))
        ' With no blank new row, Rows(current) counts only data rows.
        Dim dv As New DataGridView() With {.AllowUserToAddRows = False}
        form.Controls.Add(dv)
        form.Show()
        dv.DataSource = dt
        dv.CurrentCell = dv.Rows(current).Cells(0)
        Return dv
    End Function

    <Fact>
    Public Sub FixedLayoutTakesTheCurrentRow()
        Using f As New Form()
            ' With row 1 current only bill F2 is built, so 西店 appears in the note and 东店 does not.
            Dim html As String = New EX_APPLY.ChaoSu().getBillWebContent("S9", Grid(f, 1))
            Assert.Contains("S9发货单", html)
            Assert.Contains("<td width='21%' height=24 align=center>F2</td>", html)
            Assert.Contains("西店", html)
            Assert.DoesNotContain("东店", html)
        End Using
    End Sub

    <Fact>
    Public Sub TemplateGroupsTheBillsRowsByCategory()
        Using f As New Form()
            Dim html As String = New EX_APPLY.ChaoSu().getBillContent("S9", Grid(f, 0))
            Assert.Contains("<h3>S9发货单</h3>", html)
            ' rows 0 and 2 share every group: one block with both; row 3 its own block; row 1 is another bill
            Assert.Equal(2, html.Split(New String() {"<td colspan=5>"}, StringSplitOptions.None).Length - 1)
            ' Within the note the rows keep their grid order: A1, then A2, then the 裤子 block.
            Assert.True(html.IndexOf("A1") < html.IndexOf("A2") AndAlso html.IndexOf("A2") < html.IndexOf("裤子 / 银牌"))
            Assert.Contains("B2", html)
            Assert.DoesNotContain("B1", html)
            Assert.DoesNotContain("$", html)
        End Using
    End Sub

    <Fact>
    Public Sub MissingTemplateGivesEmptyNote()
        Using f As New Form()
            Dim dv As DataGridView = Grid(f, 0)
            ' The template is Model.html in the ChaoSu folder beside the test binaries. It is
            ' moved aside and moved back in Finally so the other tests still find it.
            Dim model As String = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "ChaoSu", "Model.html")
            IO.File.Move(model, model & ".off")
            Try
                Assert.Equal("", New EX_APPLY.ChaoSu().getBillContent("S9", dv))
            Finally
                IO.File.Move(model & ".off", model)
            End Try
        End Using
    End Sub

End Class
