' Turns the bill grid's selected row into a printable HTML delivery note. getBillWebContent writes
' a fixed page whose cells are filled from named columns of that one row. getBillContent reads a
' template file and fills its header and footer from that row. It repeats the template's category
' and detail sections over every row sharing the row's 单据号, grouping rows whose class, brand,
' subclass and size group all match. getSameNo collects matching row indices as a "|"-ended
' string, and getMidStringTrue cuts out text between two markers, both for sections and for
' $column$ placeholders.
Imports System.Windows.Forms
Imports System.IO

''' <summary>
''' Holds no fields; each call works only from its arguments and the template file, so the methods
''' can be called in any order.
''' </summary>
Public Class ChaoSu

    '获取发货单
    Public Function getBillWebContent(ByVal sSite As String, ByVal DV As DataGridView) As String
        Dim sRet As String = ""
        ' The meta tag declares gb2312 as the page charset; the STYLE1 class defined here is used
        ' only by the title cell.
        sRet &= "<!DOCTYPE html PUBLIC '-//W3C//DTD XHTML 1.0 Transitional//EN' 'http://www.w3.org/TR/xhtml1/DTD/xhtml1-transitional.dtd'>" & vbCrLf & _
              "<html xmlns='http://www.w3.org/1999/xhtml'>" & vbCrLf & _
             "<head>" & vbCrLf & _
             "<meta http-equiv='Content-Type' content='text/html; charset=gb2312'/>" & vbCrLf & _
             "<title>单据打印</title> " & vbCrLf & _
             "<style type='text/css'>" & vbCrLf & _
           "   <!-- " & vbCrLf & _
           ".STYLE1 {" & vbCrLf & _
           vbTab & "font-size: medium;" & vbCrLf & _
           vbTab & "font-weight: bold;" & vbCrLf & _
           "}" & vbCrLf & _
           "-->" & vbCrLf & _
           "</style>" & vbCrLf & _
             "</head>" & vbCrLf & _
           "<body>" & vbCrLf

        sRet &= "<table border=0 width=69% bordercolorlight=#C0C0C0 bordercolordark=#C0C0C0 style='border-collapse: collapse ; font-size: x-small'>" & vbCrLf & _
                "<tr>" & vbCrLf
        ' $site$ becomes sSite, so the title reads as the site name followed by 发货单; colspan 8
        ' stretches it across the header table.
        sRet &= "<td height=24 colspan='8' align=center bgcolor=white><span class='STYLE1'>$site$发货单</span></td>".Replace("$site$", sSite) & vbCrLf & _
                "</tr>" & vbCrLf & _
                "<tr>" & vbCrLf & _
                "<td width='14%' height=24 align=center><div align='left'>客户编号：</div></td>" & vbCrLf
        sRet &= "<td width='15%' height=24 align=center>$接收仓代码$</td>".Replace("$接收仓代码$", DV.Rows(DV.CurrentCell.RowIndex).Cells("接收仓代码").Value.ToString) & vbCrLf & _
                "<td width='15%' height=24 align=center><div align='left'>发货单号:</div></td>" & vbCrLf
        sRet &= "<td width='21%' height=24 align=center>$单据号$</td>".Replace("$单据号$", DV.Rows(DV.CurrentCell.RowIndex).Cells("单据号").Value.ToString) & vbCrLf & _
                "</tr>" & vbCrLf & _
                "<tr>" & vbCrLf & _
                "<td align=center height=24><div align='left'>客户名称：</div></td>" & vbCrLf
        sRet &= "<td align=center height=24>$接收仓名称$</td>".Replace("$接收仓名称$", DV.Rows(DV.CurrentCell.RowIndex).Cells("接收仓名称").Value.ToString) & vbCrLf & _
                "<td align=center height=24><div align='left'>单据日期：</div></td>" & vbCrLf
        sRet &= "<td align=center height=24>$单据日期$</td>".Replace("$单据日期$", DV.Rows(DV.CurrentCell.RowIndex).Cells("单据日期").Value.ToString) & vbCrLf & _
                "</tr>" & vbCrLf & _
                "<tr>" & vbCrLf & _
                "<td align=center height=24><div align='left'>客户地址：</div></td>" & vbCrLf & _
                "<td align=center height=24>&nbsp;</td>" & vbCrLf & _
                "<td align=center height=24><div align='left'>生效日期：</div></td>" & vbCrLf
        ' The 客户地址 cell just above and the 订单类型 and 原始单号 cells below get &nbsp; instead of grid
        ' data.
        sRet &= "<td align=center height=24>$生效日期$</td>".Replace("$生效日期$", DV.Rows(DV.CurrentCell.RowIndex).Cells("生效日期").Value.ToString) & vbCrLf & _
                "</tr>" & vbCrLf & _
                "<tr>" & vbCrLf & _
                "<td align=center height=24><div align='left'>订单类型：</div></td>" & vbCrLf & _
                "<td align=center height=24>&nbsp;</td>" & vbCrLf & _
                "<td align=center height=24><div align='left'>打印日期:</div></td>" & vbCrLf
        sRet &= "<td align=center height=24>$打印日期$</td>".Replace("$打印日期$", DV.Rows(DV.CurrentCell.RowIndex).Cells("打印日期").Value.ToString) & vbCrLf & _
                "</tr>" & vbCrLf & _
                "<tr>" & vbCrLf & _
                "<td align=center height=24><div align='left'>原始单号:</div></td>" & vbCrLf & _
                "<td align=center height=24>&nbsp;</td>" & vbCrLf & _
                "<td align=center height=24><div align='left'>制单人:</div></td>" & vbCrLf
        sRet &= "<td align=center height=24>$制单人$</td>".Replace("$制单人$", DV.Rows(DV.CurrentCell.RowIndex).Cells("制单人").Value.ToString) & vbCrLf & _
                "</tr>" & vbCrLf & _
                "<tr>" & vbCrLf & _
                "<td align=center height=24><div align='left'>备注：</div></td>" & vbCrLf
        sRet &= "<td align=center height=24>$备注$</td>".Replace("$备注$", DV.Rows(DV.CurrentCell.RowIndex).Cells("备注").Value.ToString) & vbCrLf & _
                "<td align=center height=24><div align='left'></div></td>" & vbCrLf & _
                "<td align=center height=24></td>" & vbCrLf & _
                "</tr>" & vbCrLf & _
                "<tr>" & vbCrLf & _
                "<td align=center height=24><div align='left'>仓库:</div></td>" & vbCrLf
        ' Code and name are joined with no separator, e.g. code 01 and name 总仓 print as 01总仓; the
        ' class and subclass cells below are joined the same way.
        sRet &= "<td align=center height=24>$发出仓代码$$发出仓名称$</td>".Replace("$发出仓代码$", DV.Rows(DV.CurrentCell.RowIndex).Cells("发出仓代码").Value.ToString).Replace("$发出仓名称$", DV.Rows(DV.CurrentCell.RowIndex).Cells("发出仓名称").Value.ToString) & vbCrLf & _
                "<td align=center height=24><div align='left'></div></td>" & vbCrLf & _
                "<td align=center height=24>&nbsp;</td>" & vbCrLf & _
                "</tr>" & vbCrLf & _
                "</table>" & vbCrLf

        ' A second borderless table carries the class, subclass and size-group line, again from
        ' the current row.
        sRet &= "<table border=0 width=69% bordercolorlight=#C0C0C0 bordercolordark=#C0C0C0 style='border-collapse: collapse ; font-size: x-small'>" & vbCrLf & _
                "<tr>" & vbCrLf & _
                "<td width='9%' height=24 align=center><div align='left'>大类:</div></td>" & vbCrLf
        sRet &= "<td width='9%' height=24 align=center><div align='left'>$大类号$$大类名$</div></td>".Replace("$大类号$", DV.Rows(DV.CurrentCell.RowIndex).Cells("大类号").Value.ToString).Replace("$大类名$", DV.Rows(DV.CurrentCell.RowIndex).Cells("大类名").Value.ToString) & vbCrLf & _
                "<td width='8%' height=24 align=center><div align='left'>小类:</div></td>" & vbCrLf
        sRet &= "<td width='9%' height=24 align=center><div align='left'>$小类号$$小类名$</div></td>".Replace("$小类号$", DV.Rows(DV.CurrentCell.RowIndex).Cells("小类号").Value.ToString).Replace("$小类名$", DV.Rows(DV.CurrentCell.RowIndex).Cells("小类名").Value.ToString) & vbCrLf & _
                "<td width='10%' height=24 align=center><div align='left'>尺码组:</div></td>" & vbCrLf
        sRet &= "<td width='9%' height=24 align=center><div align='left'>$尺码组$</div></td>".Replace("$尺码组$", DV.Rows(DV.CurrentCell.RowIndex).Cells("尺码组").Value.ToString) & vbCrLf & _
                "<td width='9%' height=24 align=center><div align='left'></div></td>" & vbCrLf & _
                "<td width='37%' align=center><div align='left'></div></td>" & vbCrLf & _
                "</tr>" & vbCrLf & _
                "</table>" & vbCrLf

        '明细
        sRet &= "<table border=1 width=69% bordercolorlight=#C0C0C0 bordercolordark=#C0C0C0 style='border-collapse: collapse ; font-size: x-small'>" & vbCrLf & _
                "<tr>" & vbCrLf & _
                "<td width='9%' height=24 align=center><div align='left'>款号</div></td>" & vbCrLf & _
                "<td width='9%' height=24 align=center><div align='left'>款名</div></td>" & vbCrLf & _
                "<td width='11%' height=24 align=center><div align='left'>颜色</div></td>" & vbCrLf & _
                "<td width='11%' height=24 align=center><div align='left'>合计</div></td>" & vbCrLf & _
                "<td width='12%' height=24 align=center><div align='left'>销售价</div></td>" & vbCrLf & _
                "<td width='18%' height=24 align=center><div align='left'>销售金额</div></td>" & vbCrLf & _
                "<td width='15%' height=24 align=center><div align='left'>吊牌价</div></td>" & vbCrLf & _
                "<td width='15%' align=center><div align='left'>吊牌金额</div></td>" & vbCrLf & _
                "</tr>" & vbCrLf & _
                "<tr>" & vbCrLf
        ' Exactly one detail line is written, from the current row only, even when other grid rows
        ' share its 单据号; getBillContent is the path that gathers such rows.
        sRet &= "<td align=center height=24> <div align='left'>$款号$</div></td>".Replace("$款号$", DV.Rows(DV.CurrentCell.RowIndex).Cells("款号").Value.ToString) & vbCrLf & _
                "<td align=center height=24><div align='left'>$款名$</div></td>".Replace("$款名$", DV.Rows(DV.CurrentCell.RowIndex).Cells("款名").Value.ToString) & vbCrLf & _
                "<td align=center height=24><div align='left'>$颜色$</div></td>".Replace("$颜色$", DV.Rows(DV.CurrentCell.RowIndex).Cells("颜色").Value.ToString) & vbCrLf & _
                "<td align=center height=24><div align='left'>$数量$</div></td>".Replace("$数量$", DV.Rows(DV.CurrentCell.RowIndex).Cells("数量").Value.ToString) & vbCrLf & _
                "<td align=center height=24><div align='left'>-</div></td>" & vbCrLf & _
                "<td align=center height=24><div align='left'>-</div></td>" & vbCrLf
        ' The two 销售 columns get a literal "-", while 零售价 and 金额小计 fill the 吊牌价 and 吊牌金额 columns;
        ' the totals row after it has labels but no values.
        sRet &= "<td align=center height=24><div align='left'>$零售价$</div></td>".Replace("$零售价$", DV.Rows(DV.CurrentCell.RowIndex).Cells("零售价").Value.ToString) & vbCrLf & _
                "<td align=center><div align='left'>$金额小计$</div></td>".Replace("$金额小计$", DV.Rows(DV.CurrentCell.RowIndex).Cells("金额小计").Value.ToString) & vbCrLf & _
                "</tr>" & vbCrLf & _
                "<tr>" & vbCrLf & _
                "<td align=center height=24><div align='left'>合计:</div></td>" & vbCrLf & _
                "<td align=center height=24><div align='left'></div></td>" & vbCrLf & _
                "<td align=center height=24><div align='left'>销售金额总计:</div></td>" & vbCrLf & _
                "<td align=center height=24><div align='left'></div></td>" & vbCrLf & _
                "<td align=center height=24><div align='left'>吊牌金额总计:</div></td>" & vbCrLf & _
                "<td align=center height=24><div align='left'></div></td>" & vbCrLf & _
                "<td align=center height=24><div align='left'></div></td>" & vbCrLf & _
                "<td align=center><div align='left'></div></td>" & vbCrLf & _
                "</tr>" & vbCrLf & _
                "</table>" & vbCrLf

        '表尾
        sRet &= "<table border=0 width=69% bordercolorlight=#C0C0C0 bordercolordark=#C0C0C0 style='border-collapse: collapse ; font-size: x-small'>" & vbCrLf & _
                "<tr>" & vbCrLf & _
                "<td width='11%' height=24 align=center><div align='left'></div></td>" & vbCrLf & _
                "<td width='11%' height=24 align=center><div align='left'></div></td>" & vbCrLf & _
                "<td width='15%' height=24 align=center><div align='left'></div></td>" & vbCrLf & _
                "<td width='12%' height=24 align=center><div align='left'></div></td>" & vbCrLf & _
                "</tr>" & vbCrLf & _
                "<tr>" & vbCrLf & _
                "<td align=center height=24><div align='left'>操作员:</div></td>" & vbCrLf
        ' The first footer row is an empty spacer fixing column widths; 操作员 and 复核人 come from the
        ' current row.
        sRet &= "<td align=center height=24><div align='left'>$操作员$</div></td>".Replace("$操作员$", DV.Rows(DV.CurrentCell.RowIndex).Cells("操作员").Value.ToString) & vbCrLf & _
                "<td align=center height=24><div align='left'>复核人:</div></td>" & vbCrLf
        sRet &= "<td align=center height=24><div align='left'>$复核人$</div></td>".Replace("$复核人$", DV.Rows(DV.CurrentCell.RowIndex).Cells("复核人").Value.ToString) & vbCrLf & _
               "</tr>" & vbCrLf & _
               "</table>" & vbCrLf & _
            "</body>" & vbCrLf & _
            "</html>"
        Return sRet
    End Function

    ''' <summary>
    ''' Fills the template and returns it; when the file is absent the result is "" because sContent
    ''' keeps its initial value. The template marks its parts with the comment markers 表头, 大类, 明细,
    ''' 明细行 and 表尾 开始/结束, and the row template only takes effect when it lies inside the 明细 section.
    ''' </summary>
    Public Function getBillContent(ByVal sSite As String, ByVal DV As DataGridView) As String
        Dim sRet As String = ""
        ' The template lives in a ChaoSu folder under the application base directory.
        Dim sPath As String = System.AppDomain.CurrentDomain.BaseDirectory & "\ChaoSu\Model.html"
        Dim sContent As String = ""

        Dim sH As String, sB As String, sF As String
        If IO.File.Exists(sPath) Then
            '文件存在
            sContent = My.Computer.FileSystem.ReadAllText(sPath, System.Text.Encoding.Default)
            ' $site$ is replaced across the whole template before any section is cut, so the
            ' placeholder loops below never meet it and never try to look up a column named site.
            sContent = sContent.Replace("$site$", sSite)
            '查找表头
            '解析表头字段
            sH = getMidStringTrue(sContent, "<!--表头开始-->", "<!--表头结束-->")
            '查替换变量
            Dim sHDone As String = ""
            While sH.IndexOf("$") > -1
                ' Each pass takes the text between the first two "$" and replaces that placeholder
                ' with the cell from the column of that name, then continues after it. Every "$" in a
                ' section must therefore belong to a $column$ pair that names an existing grid
                ' column.
                Dim sField As String = getMidStringTrue(sH, "$", "$")
                ' The first "$field$" occurrence begins at the first "$", so iAt marks the
                ' placeholder just found. Trace: "号:$单据号$ 日:$单据日期$" gives 单据号 at 2, appends "号:"
                ' plus the cell, and continues with " 日:$单据日期$".
                Dim iAt As Integer = sH.IndexOf("$" & sField & "$")
                sHDone &= sH.Substring(0, iAt) & DV.Rows(DV.CurrentCell.RowIndex).Cells(sField).Value.ToString
                ' Skipping sField.Length + 2 characters drops the placeholder together with both
                ' "$" signs.
                sH = sH.Substring(iAt + sField.Length + 2)
            End While
            ' Text after the last placeholder is still left in sH and is appended here.
            sH = sHDone & sH
            ' Rows of the same bill are found by the current row's 单据号.
            Dim sNo As String = DV.Rows(DV.CurrentCell.RowIndex).Cells("单据号").Value.ToString
            ' With no list, getSameNo scans every grid row and returns indices like "2|5|7|", so
            ' Split leaves a trailing empty entry that the IsNumeric checks skip.
            Dim sSamNoList() As String = getSameNo(sNo, "单据号", Nothing, DV).Split("|"c)
            ' sDidNoUse starts with and keeps "|" delimiters, so the "|" & n & "|" test matches
            ' whole indices only; done row 11 does not make row 1 look done.
            sB = "" : Dim sDidNoUse As String = "|"
            '解析大类及明细
            For Each sSamNo In sSamNoList
                '避免重复循环
                If sDidNoUse.IndexOf("|" & sSamNo & "|") = -1 Then
                    ' Only numeric entries are row indices; DV.Rows(sSamNo) relies on the string
                    ' converting implicitly to an Integer.
                    If IsNumeric(sSamNo) Then
                        '大类正确性验证开始
                        Dim sBLName As String = DV.Rows(sSamNo).Cells("大类名").Value.ToString
                        Dim sPPName As String = DV.Rows(sSamNo).Cells("品牌名").Value.ToString
                        Dim sXLName As String = DV.Rows(sSamNo).Cells("小类名").Value.ToString
                        Dim sCMZName As String = DV.Rows(sSamNo).Cells("尺码组").Value.ToString
                        ' The four lists narrow the bill's rows step by step: same 大类名, then same
                        ' 品牌名 among those, then same 小类名, then same 尺码组.
                        Dim sBLList() As String = getSameNo(sBLName, "大类名", sSamNoList, DV).Split("|"c)
                        Dim sPPList() As String = getSameNo(sPPName, "品牌名", sBLList, DV).Split("|"c)
                        Dim sXLList() As String = getSameNo(sXLName, "小类名", sPPList, DV).Split("|"c)
                        Dim sCMZList() As String = getSameNo(sCMZName, "尺码组", sXLList, DV).Split("|"c)
                        ' Equal lengths mean every row of this bill with this 大类名 also shares
                        ' brand, subclass and size group, so all go under one category block.
                        ' Example: bill rows 3, 4 and 5, with rows 3 and 4 sharing 大类名, give
                        ' sBLList length 3 counting the empty tail. If row 4 has another brand,
                        ' sPPList has length 2 and row 3 goes to the Else branch alone.
                        If sBLList.Length = sPPList.Length And sBLList.Length = sXLList.Length And sBLList.Length = sCMZList.Length Then
                            '解析变量
                            '大类
                            Dim sBLV As String = getMidStringTrue(sContent, "<!--大类开始-->", "<!--大类结束-->")
                            '查替换大类变量
                            Dim sBLVDone As String = ""
                            ' Same placeholder walk as the header, but reading from row sSamNo.
                            While sBLV.IndexOf("$") > -1
                                Dim sField As String = getMidStringTrue(sBLV, "$", "$")
                                Dim iAt As Integer = sBLV.IndexOf("$" & sField & "$")
                                sBLVDone &= sBLV.Substring(0, iAt) & DV.Rows(sSamNo).Cells(sField).Value.ToString
                                sBLV = sBLV.Substring(iAt + sField.Length + 2)
                            End While
                            sBLV = sBLVDone & sBLV

                            '明细
                            '先解析出明细行
                            Dim sMX As String = getMidStringTrue(sContent, "<!--明细开始-->", "<!--明细结束-->")
                            ' sMXH is the one-row template; it is filled once per grouped row and
                            ' the filled copies are concatenated in sMXHV.
                            Dim sMXH As String = getMidStringTrue(sContent, "<!--明细行开始-->", "<!--明细行结束-->")
                            Dim sMXHV As String = ""
                            ' sCMZList holds the same rows as sBLList here; each filled row is
                            ' recorded in sDidNoUse so the outer loop does not print it again.
                            For Each [iN] In sCMZList
                                '求明细行
                                Dim sLH As String = sMXH
                                If IsNumeric([iN]) Then
                                    '查替换明细行变量
                                    Dim sLHDone As String = ""
                                    While sLH.IndexOf("$") > -1
                                        Dim sField As String = getMidStringTrue(sLH, "$", "$")
                                        Dim iAt As Integer = sLH.IndexOf("$" & sField & "$")
                                        sLHDone &= sLH.Substring(0, iAt) & DV.Rows([iN]).Cells(sField).Value.ToString
                                        sLH = sLH.Substring(iAt + sField.Length + 2)
                                    End While
                                    sMXHV &= sLHDone & sLH
                                    sDidNoUse &= [iN] & "|"
                                End If
                            Next

                            ' Only the row template inside the detail section is swapped for the
                            ' filled rows; the rest of the detail section's text is kept as it
                            ' stands.
                            sMX = sMX.Replace(sMXH, sMXHV)

                            ' Each group adds its category block followed by its detail block, in
                            ' the order the groups are met in the bill's row list.
                            sB &= sBLV & sMX
                        Else
                            ' When rows sharing this 大类名 differ in brand, subclass or size group,
                            ' this row is printed alone: its own category block plus the whole
                            ' detail section filled from it.
                            Dim sBLV As String = getMidStringTrue(sContent, "<!--大类开始-->", "<!--大类结束-->")
                            '查替换大类变量
                            Dim sBLVDone As String = ""
                            While sBLV.IndexOf("$") > -1
                                Dim sField As String = getMidStringTrue(sBLV, "$", "$")
                                Dim iAt As Integer = sBLV.IndexOf("$" & sField & "$")
                                sBLVDone &= sBLV.Substring(0, iAt) & DV.Rows(sSamNo).Cells(sField).Value.ToString
                                sBLV = sBLV.Substring(iAt + sField.Length + 2)
                            End While
                            sBLV = sBLVDone & sBLV

                            Dim sMX As String = getMidStringTrue(sContent, "<!--明细开始-->", "<!--明细结束-->")
                            Dim sMXDone As String = ""
                            ' Here the entire detail section, row template included, is walked for
                            ' placeholders from the single row.
                            While sMX.IndexOf("$") > -1
                                Dim sField As String = getMidStringTrue(sMX, "$", "$")
                                Dim iAt As Integer = sMX.IndexOf("$" & sField & "$")
                                sMXDone &= sMX.Substring(0, iAt) & DV.Rows(sSamNo).Cells(sField).Value.ToString
                                sMX = sMX.Substring(iAt + sField.Length + 2)
                            End While
                            sMX = sMXDone & sMX
                            ' Only sSamNo is marked done, so the other rows of its class are each
                            ' handled on their own turn of the outer loop.
                            sDidNoUse &= sSamNo & "|"
                            sB &= sBLV & sMX
                        End If
                    End If
                End If
            Next
            '解析表尾
            sF = "" : sF = getMidStringTrue(sContent, "<!--表尾开始-->", "<!--表尾结束-->")
            '查替换表尾变量
            Dim sFDone As String = ""
            While sF.IndexOf("$") > -1
                Dim sField As String = getMidStringTrue(sF, "$", "$")
                Dim iAt As Integer = sF.IndexOf("$" & sField & "$")
                sFDone &= sF.Substring(0, iAt) & DV.Rows(DV.CurrentCell.RowIndex).Cells(sField).Value.ToString
                sF = sF.Substring(iAt + sField.Length + 2)
            End While
            sF = sFDone & sF
            ' Each final Replace finds a section's original inner text again by its markers and
            ' swaps every occurrence of that text for the filled version.
            sContent = sContent.Replace(getMidStringTrue(sContent, "<!--表头开始-->", "<!--表头结束-->"), sH)
            ' The category template is emptied because the filled category blocks already sit in
            ' sB. This runs before the detail replace, so filled blocks in sB that equal the raw
            ' template text are not wiped.
            sContent = sContent.Replace(getMidStringTrue(sContent, "<!--大类开始-->", "<!--大类结束-->"), "")
            ' The detail section is located again in sContent as it stands after the category was
            ' cleared, then replaced with all groups.
            sContent = sContent.Replace(getMidStringTrue(sContent, "<!--明细开始-->", "<!--明细结束-->"), sB)
            sContent = sContent.Replace(getMidStringTrue(sContent, "<!--表尾开始-->", "<!--表尾结束-->"), sF)
        End If
        sRet = sContent
        Return sRet
    End Function

    ''' <summary>
    ''' Returns the indices of rows whose sFiled cell text equals sValue, each followed by "|", or
    ''' "" when none match. With iList Nothing it scans rows 0 to RowCount - 1. Otherwise it tests
    ''' only the numeric entries of iList, keeping their order, which lets getBillContent narrow one
    ''' list into the next.
    ''' </summary>
    Private Function getSameNo(ByVal sValue As String, ByVal sFiled As String, ByVal iList() As String, ByVal DV As DataGridView) As String
        Dim sRet As String = ""
        If iList Is Nothing Then
            For i As Integer = 0 To DV.RowCount - 1
                If DV.Rows(i).Cells(sFiled).Value.ToString = sValue Then
                    sRet &= i.ToString & "|"
                End If
            Next
        Else
            For Each [iN] In iList
                If IsNumeric([iN]) Then
                    If DV.Rows([iN]).Cells(sFiled).Value.ToString = sValue Then
                        sRet &= [iN] & "|"
                    End If
                End If
            Next
        End If
        getSameNo = sRet
    End Function

    '功能：获取中间字符串
    '参数:strContent string 源串
    '参数:strStart string 开始字符串
    '参数:strEnd string 结束字符串
    Public Function getMidStringTrue(ByVal strContent As String, ByVal strStart As String, ByVal strEnd As String, Optional ByVal booHead As Boolean = False) As String
        ' The result is set to "" before the Try, so any exception caught below makes the function
        ' return an empty string.
        getMidStringTrue = ""
        Dim strContent2 As String
        Dim intLeft As Long
        Dim intRight As Long
        Try
            '--计算开始字符串位置
            intLeft = strContent.IndexOf(strStart)
            ' strContent2 is the text after the first strStart, and the end marker is searched
            ' only there, so it must come after the start.
            strContent2 = Right(strContent, strContent.Length - intLeft - strStart.Length)
            '--计算结束字符串位置
            intRight = strContent2.IndexOf(strEnd)
            ' Mid is 1-based, hence the + 1. Trace with "a[xy]b", "[" and "]": intLeft is 1,
            ' strContent2 is "xy]b", intRight is 2, and Mid from 3 for 2 gives "xy".
            getMidStringTrue = Mid(strContent, intLeft + strStart.Length + 1, intRight)
            ' booHead puts the markers back around the result on their own lines; getBillContent
            ' never passes it.
            If booHead Then
                getMidStringTrue = strStart & vbCrLf & getMidStringTrue & vbCrLf & strEnd
            End If
        Catch e As Exception
        End Try
    End Function

End Class
