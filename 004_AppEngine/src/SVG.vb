''' <summary>
''' Rewrites the stored workflow diagram for one process node, based on the task's current status.
''' modifySvgAtt first gathers the headship names and user names that TASK_FORM_ID,
''' TASK_PROCESS_TYPE, TASK_CONDTION_G_ID and TASK_PROCESS_ID select from VWEF_TASK_USER. It then
''' loads the newest TASK_SVG for the process and form, and finds the SVG element whose ID is the
''' node code returned by Get_PC_Code. It sets that element's stroke to Value and changes its label
''' and fill according to StatusType. Finally it writes the SVG text back to the TWFE_TASK row
''' TaskID, repeating the update while the returned table is empty.
''' </summary>
Public Class SVG

    Public Shared Sub modifySvgAtt(ByVal sysParams As String(), ByVal PID As String, ByVal PCID As String, ByVal Name As String, ByVal Value As String _
                            , ByVal TaskID As String, ByVal FormID As String, ByVal ProcessType As String, ByVal StatusType As String, ByVal Site As String, ByVal HSS As String)
        Dim PCCode As String = ""
        Dim UpdateHS As String = ""
        Dim tContent As New TWBS_PROCESS_CONTENT
        ' The node code is used as the element ID inside the loaded SVG. If no element has that
        ' ID, the diagram is left as it is but the SVG is still written back.
        PCCode = tContent.Get_PC_Code(sysParams, PCID)

        Dim UserName As String = ""
        Dim HeadShipn As String = ""
        Dim UserN As String = ""
        Dim sql As String
        Dim tTaskUser As DataSet
        Dim tRow As DataRow

        ' Approver names are only collected when TaskID is set. Otherwise the labels written for
        ' "A", "AN" and "NA" start with two empty lines.
        If TaskID <> "" Then
            sql = "Select TASK_HEADSHIP,HEADSHIP_ID,TASK_TYPE,HEADSHIP_NAME,USER_NAME From VWEF_TASK_USER WHERE    TASK_FORM_ID = '" & Replace(FormID, "'", "''") & "'   " _
                  & "AND   TASK_PROCESS_TYPE = '" & Replace(ProcessType, "'", "''") & "'   AND   TASK_CONDTION_G_ID = '" & Replace(PCID, "'", "''") & "'   AND   TASK_PROCESS_ID = '" & Replace(PID, "'", "''") & "'" _
                  & "   order by TASK_TYPE"
            tTaskUser = DBBase.AppDB.getDataSet(sysParams, sql)
            If tTaskUser.Tables(0).Rows.Count > 0 Then
                For Each tRow In tTaskUser.Tables(0).Rows
                    If tRow("TASK_TYPE").ToString = "" Then
                        ' A row counts only when its HEADSHIP_ID occurs as a substring of
                        ' TASK_HEADSHIP. For example, "H2" matches "H1,H2".
                        If tRow("TASK_HEADSHIP").ToString.IndexOf(tRow("HEADSHIP_ID").ToString) > -1 Then
                            ' Rows come ordered by TASK_TYPE, so UpdateHS keeps the first matching
                            ' HEADSHIP_ID. It is written to TASK_USER_HEADSHIP later.
                            If UpdateHS = "" Then UpdateHS = tRow("HEADSHIP_ID").ToString
                            ' Duplicates are skipped by a substring test. A name that already
                            ' occurs inside the collected text, for example "Li" after "Lin,", is
                            ' therefore not added.
                            If HeadShipn.IndexOf(tRow("HEADSHIP_NAME").ToString) = -1 Then HeadShipn &= tRow("HEADSHIP_NAME").ToString & ","
                            If UserN.IndexOf(tRow("USER_NAME").ToString) = -1 Then UserN &= tRow("USER_NAME").ToString & ","
                        End If
                    Else
                        ' Any row with a non-empty TASK_TYPE adds the "(有加/签)" marker to the user
                        ' list once, without a comma.
                        If UserN.IndexOf("(有加/签)") = -1 Then UserN &= "(有加/签)"
                    End If
                Next
                ' The trailing comma left by the loop is removed. "A,B," becomes "A,B".
                If Right(HeadShipn, 1) = "," Then HeadShipn = Left(HeadShipn, HeadShipn.Length - 1)
                If Right(UserN, 1) = "," Then UserN = Left(UserN, UserN.Length - 1)
            End If
        End If
        ' Long text is cut to 8 characters plus "...". For example, "Alice,Bob,Carol" becomes
        ' "Alice,Bo...", which keeps the label short.
        If HeadShipn.Trim.Length > 8 Then
            HeadShipn = Left(HeadShipn.Trim, 8) & "..."
        End If
        If UserN.Trim.Length > 8 Then
            UserN = Left(UserN.Trim, 8) & "..."
        End If
        Dim tTask As DataSet
        Dim SVG As String = ""
        Try
            ' SVG is still empty here, so the query always runs. Ordering by TASK_UPDATE
            ' descending picks the most recently updated row.
            If SVG = "" Then
                sql = "SELECT TASK_SVG FROM TWFE_TASK WHERE (TASK_PROCESS_ID = '" & Replace(PID, "'", "''") & "') AND (TASK_FORM_ID = '" & Replace(FormID, "'", "''") & "') ORDER BY TASK_UPDATE DESC"
                tTask = DBBase.AppDB.getDataSet(sysParams, sql)
                If tTask.Tables(0).Rows.Count > 0 Then
                    SVG = tTask.Tables(0).Rows(0)("TASK_SVG").ToString
                End If

            End If
        Catch ex As Exception
            ' On failure the error is logged and SVG stays empty, so the check below skips all
            ' loading and writing.
            DBCommon.ApplicationLog.WriteToFile(sysParams, ex, " 获得单据流程内容出错！8976678231")
        End Try

        Dim vc As New PerfectSVG.VectorControl.VectorControl
        If SVG.Trim <> "" Then
            Try
                vc.LoadSVG(SVG)
                Dim element As PerfectSVG.VectorControl.VectorElement = vc.Document.GetElementByID(PCCode)
                If Not element Is Nothing Then
                    element.SetAttribute("stroke", Value)
                    ' "I" appends "跳过" and "D" appends "进行中..." plus a red fill. Both do this only
                    ' when the label contains none of "进行中", "跳过" or "同意", so repeated calls do
                    ' not stack markers. "A", "AN" and "NA" replace the label with headships,
                    ' users and a verdict line. "W" appends "等待影像..." unconditionally.
                    Select Case StatusType
                        Case "I"
                            Dim txt As String = element.GetAttribute("labelText")
                            If txt.IndexOf("进行中") = -1 And txt.IndexOf("跳过") = -1 And txt.IndexOf("同意") = -1 Then
                                element.SetAttribute("labelText", txt & vbCrLf & "跳过")
                            End If
                        Case "D"
                            Dim txt As String = element.GetAttribute("labelText")
                            If txt.IndexOf("进行中") = -1 And txt.IndexOf("跳过") = -1 And txt.IndexOf("同意") = -1 Then
                                element.SetAttribute("labelText", txt & vbCrLf & "进行中...")
                                element.SetAttribute("fill", "red")
                            End If


                        Case "A"
                            element.SetAttribute("labelText", HeadShipn & vbCrLf & UserN & vbCrLf & "同意")
                            element.SetAttribute("fill", "red")
                        Case "AN"
                            element.SetAttribute("labelText", HeadShipn & vbCrLf & UserN & vbCrLf & "同意(未完...)")
                        Case "NA"
                            element.SetAttribute("labelText", HeadShipn & vbCrLf & UserN & vbCrLf & "不同意")


                        Case "W"
                            Dim txt As String = element.GetAttribute("labelText")
                            element.SetAttribute("labelText", txt & vbCrLf & "等待影像...")
                    End Select
                End If
            Catch ex As Exception
                DBCommon.ApplicationLog.WriteToFile(sysParams, ex, " 处理流程状态出错！8976678231")
            Finally
                vc.Dispose()
            End Try
            Try
                Dim T As DataSet
                ' When a matching headship was found, TASK_USER_HEADSHIP is written as well. Each
                ' entry has the form "FIELD〓value".
                If UpdateHS <> "" Then
                    Dim UD(2) As String
                    UD(0) = "TASK_SVG〓" & vc.Document.Code
                    UD(1) = "TASK_UPDATE〓" & Now.ToString
                    UD(2) = "TASK_USER_HEADSHIP〓" & UpdateHS
                    T = DBBase.AppDB.UpdateData(sysParams, "TWFE_TASK", "TASK_ID", TaskID, False, UD)
                    Dim LoopCount As Integer = 0
                    ' The update is repeated while the returned table has no rows, with a 30 ms
                    ' pause each time. It gives up after LoopCount passes 10, so there are at most
                    ' 12 calls in total.
                    Do While T.Tables(0).Rows.Count = 0
                        T = DBBase.AppDB.UpdateData(sysParams, "TWFE_TASK", "TASK_ID", TaskID, False, UD)
                        LoopCount += 1
                        Threading.Thread.Sleep(30)
                        If LoopCount > 10 Then Exit Do
                    Loop
                Else
                    Dim UD(1) As String
                    UD(0) = "TASK_SVG〓" & vc.Document.Code
                    UD(1) = "TASK_UPDATE〓" & Now.ToString
                    T = DBBase.AppDB.UpdateData(sysParams, "TWFE_TASK", "TASK_ID", TaskID, False, UD)
                    Dim LoopCount As Integer = 0
                    Do While T.Tables(0).Rows.Count = 0
                        T = DBBase.AppDB.UpdateData(sysParams, "TWFE_TASK", "TASK_ID", TaskID, False, UD)
                        LoopCount += 1
                        Threading.Thread.Sleep(30)
                        If LoopCount > 10 Then Exit Do
                    Loop
                End If

            Catch ex As Exception

            End Try

        End If


    End Sub
End Class
