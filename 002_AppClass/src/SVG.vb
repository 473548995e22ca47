' Updates one node of a stored process diagram and refreshes its exported picture. It loads the
' process's SVG text through a temporary file into a PerfectSVG Document. It finds the element
' whose id is the process content's code, sets the given attribute and a status label, and saves
' the changed SVG back to the process. It then exports the whole drawing as a GIF under
' sysParams(3)\TaskImage and records the image's relative path on the bill.
Imports System.Windows.Forms
Imports System.IO
Imports PerfectSVG.VectorControl
Imports System.Web

Public Class SVG

    Public Sub modifySvgAtt(ByVal sysParams As String(), ByVal PID As String, ByVal PCID As String, ByVal Name As String, ByVal Value As String, ByVal TaskID As String, ByVal FormID As String, ByVal ProcessType As String, ByVal StatusType As String)
        Try
            Dim pc As Process_Content
            Dim pro As Process
            Dim SS1, str1, imagePath, ImageVirtualPath, PC_Code As String
            Dim v As Document
            Dim el As VectorElement
            Dim BillImages As TBILL

            pc = New Process_Content
            PC_Code = pc.Get_PC_Code(sysParams, PCID, "")

            Dim HeadShipName As String = ""
            Dim UserName As String = ""
            ' With no TaskID, or no user rows for the task, both names stay empty, so A or NA
            ' write a label that holds only a line break.
            If TaskID <> "" Then
                Dim task_User As VWEF_TASK_USER
                Dim ds_STEP_USER As DataSet
                task_User = New VWEF_TASK_USER
                ds_STEP_USER = task_User.Get_TaskUser(sysParams, TaskID)
                If ds_STEP_USER.Tables(0).Rows.Count > 0 Then
                    HeadShipName = ds_STEP_USER.Tables(0).Rows(0).Item("HEADSHIP_NAME").ToString
                    UserName = ds_STEP_USER.Tables(0).Rows(0).Item("USER_NAME").ToString
                End If
            End If

            pro = New Process
            SS1 = pro.Get_SvgContent(sysParams, PID)
            ' Document loads from a path, so the content goes through a file of its own for each
            ' call.
            str1 = AppDomain.CurrentDomain.BaseDirectory & "\tmpSvg_" & Guid.NewGuid().ToString("N") & ".svg"
            My.Computer.FileSystem.WriteAllText(str1, SS1, False)
            v = New Document
            v.Load(str1)
            el = v.GetElementByID(PC_Code)
            ' If no element has that code, the SVG is still saved back as loaded and the image is
            ' still exported.
            If Not el Is Nothing Then
                el.SetAttribute(Name, Value)
                '添加提示信息
                Select Case StatusType
                    Case "I"
                        '跳过
                        Dim sdStr As String = el.GetAttribute("labelText")
                        el.SetAttribute("labelText", sdStr & vbNewLine & "跳过")
                    Case "D"
                        '进行中...
                        Dim sdStr As String = el.GetAttribute("labelText")
                        el.SetAttribute("labelText", sdStr & vbNewLine & "进行中...")
                    Case "A"
                        el.SetAttribute("labelText", HeadShipName & vbNewLine & UserName)
                    Case "NA"
                        el.SetAttribute("labelText", HeadShipName & vbNewLine & UserName)
                End Select
            End If
            pro.modify_SvgContent(sysParams, PID, v.Code)

            If Not Directory.Exists(sysParams(3) & "\TaskImage") Then
                Directory.CreateDirectory(sysParams(3) & "\TaskImage")
            End If
            ' There is one image per form and process, overwritten on each call: FormID F1 and PID
            ' 7 give TaskImage\F1_7.gif.
            imagePath = sysParams(3) & "\TaskImage\" & FormID & "_" & PID & ".gif"
            v.ExportWholeImage(imagePath)
            System.Windows.Forms.Application.DoEvents()
            ' The temporary file is deleted only after the export; if an earlier step throws, the
            ' file stays in the base directory.
            File.Delete(str1)

            BillImages = New TBILL
            ' Removing the sysParams(3) prefix leaves a path that starts with \TaskImage\, which
            ' is what the bill stores.
            ImageVirtualPath = Replace(imagePath, sysParams(3), "")
            ' B writes the path to the bill's first image argument and lowercase p to the second;
            ' any other value writes nothing, though the image file has already been exported.
            Select Case ProcessType
                Case "B"
                    BillImages.modify_Bill_Image(sysParams, FormID, ImageVirtualPath, "")
                Case "p"
                    BillImages.modify_Bill_Image(sysParams, FormID, "", ImageVirtualPath)
                Case Else
            End Select
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

End Class
