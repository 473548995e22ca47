' Splits one saved bill XML document into one automatic bill per content row. dowith_AutoBill puts
' placeholders into the TBILL header fields and strips every TBILL_CONTENT element to get a
' template string. For each content row it fills the placeholders from that row, adds the row back
' into the template, and passes the result to make_Bill. make_Bill adds the bill through
' BillDowith.BillAdd and, only when a task ID comes back, submits it and records a TBILL_DATA row
' through insertBillData.
Imports System.Xml

Public Class AutoBill
    Public Function dowith_AutoBill(ByVal sysParams() As String, ByVal xmlData As String, ByVal Bill_ID As String, ByVal TemplateVisionID As String _
                       , ByVal TEMPLATE_TYPE As String, ByVal G_WS As DBBase.localhost.WebService) As DataSet

        Dim myDataSet As DataSet = Nothing
        Dim intPeopleCount As Integer
        Dim strPeople(,) As String

        Dim xmlReader As New Xml.XmlDocument
        xmlReader.LoadXml(xmlData)
        Dim _nodeSaveData As XmlNode = xmlReader.SelectSingleNode("//XmlData/SaveTable")
        strPeople = Nothing
        intPeopleCount = 0

        Dim old_Content As String = ""

        ' The XML must contain an XmlData/SaveTable element; without one, _nodeSaveData is Nothing
        ' and this access throws.
        If _nodeSaveData.LocalName = "SaveTable" Then
            Dim child As XmlNode
            For Each child In _nodeSaveData.ChildNodes
                Select Case child.LocalName.Trim.ToUpper
                    Case "TBILL"
                        For Each subChild As XmlNode In child.ChildNodes
                            If subChild.LocalName.Trim.ToUpper = "BILL_USER" Then subChild.InnerText = "$BILL_USER$"
                            If subChild.LocalName.Trim.ToUpper = "BILL_AMOUNT" Then subChild.InnerText = "$BILL_AMOUNT$"
                            If subChild.LocalName.Trim.ToUpper = "BILL_ACC_AMOUNT" Then subChild.InnerText = "$BILL_ACC_AMOUNT$"
                        Next
                        ' The snapshot is taken at each TBILL, so content rows are removed only if
                        ' they come after TBILL in the document.
                        old_Content = xmlReader.InnerXml
                    Case "TBILL_CONTENT"
                        ' Removal matches the exact OuterXml text, and Replace drops every
                        ' identical copy at once.
                        old_Content = old_Content.Replace(child.OuterXml, "")
                End Select
            Next

            Dim BC_CurrAmountValue As String = ""
            Dim BC_CurrCreateUserValue As String = ""
            For Each yyyy As XmlNode In _nodeSaveData.ChildNodes
                Select Case yyyy.LocalName.Trim.ToUpper
                    Case "TBILL_CONTENT"
                        ' Every row starts from the same stripped template, so rows never build up
                        ' across bills.
                        Dim old_xml As String = old_Content
                        ' Only the amount is reset for each row; a row without BILLC_USER keeps
                        ' the previous row's user and leaves $BILL_USER$ unreplaced.
                        BC_CurrAmountValue = ""
                        For Each xxxx As XmlNode In yyyy.ChildNodes
                            If xxxx.LocalName.Trim.ToUpper = "BILLC_USER" Then
                                old_xml = old_xml.Replace("$BILL_USER$", System.Security.SecurityElement.Escape(xxxx.InnerText))
                                BC_CurrCreateUserValue = xxxx.InnerText
                            End If
                            If xxxx.LocalName.Trim.ToUpper = "BILLC_CURR_AMOUNT" Then
                                BC_CurrAmountValue = xxxx.InnerText
                            End If
                        Next

                        ' Both header amounts take this row's current amount; Escape keeps the XML
                        ' well formed, turning "A&B" into "A&amp;B".
                        old_xml = old_xml.Replace("$BILL_AMOUNT$", System.Security.SecurityElement.Escape(BC_CurrAmountValue))
                        old_xml = old_xml.Replace("$BILL_ACC_AMOUNT$", System.Security.SecurityElement.Escape(BC_CurrAmountValue))
                        ' The template's "</SaveTable>" becomes
                        ' "<TBILL_CONTENT>…</TBILL_CONTENT></SaveTable>", so each bill carries
                        ' exactly one row.
                        old_xml = old_xml.Replace("</SaveTable>", yyyy.OuterXml + "</SaveTable>")
                        make_Bill(sysParams, old_xml, TemplateVisionID, TEMPLATE_TYPE, BC_CurrCreateUserValue, G_WS)
                        System.Threading.Thread.Sleep(10)
                End Select
            Next
        End If

        ' Returns Nothing; the work is done through make_Bill's side effects.
        Return myDataSet

    End Function

    Public Function make_Bill(ByVal SysParams() As String, ByVal strResult As String, ByVal m_TemplateVisionID As String _
                                           , ByVal m_TEMPLATE_TYPE As String, ByVal CREATE_USER As String, ByVal G_WS As DBBase.localhost.WebService) As String

        Dim tID As String = ""
        Dim sFileXml As String = ""
        Dim i_TaskID As String = ""

        Dim mydataset_TEMPL As DataSet = BillDowith.BillAdd(SysParams, "", strResult, tID, m_TemplateVisionID, m_TEMPLATE_TYPE, i_TaskID, sFileXml, "", "", "", G_WS)

        ' An empty task ID after BillAdd skips both the submission and the TBILL_DATA record.
        If i_TaskID.Trim <> "" Then

            Dim sUserTop As String = ""
            Dim bUpdateTaskTable As Boolean = True
            Dim s_array As New BillDowith
            Dim DS As DataSet = s_array.BillSubmit(SysParams, i_TaskID, sFileXml, False, True, sUserTop, bUpdateTaskTable, "", m_TEMPLATE_TYPE, "N", "NEW", "AUTO", G_WS)
            ' The task ID is stored as BILLD_BILL_ID, while BILLD_TASK_ID receives an empty
            ' string.
            insertBillData(SysParams, i_TaskID, sFileXml, "", m_TemplateVisionID, CREATE_USER, G_WS)
        End If

        Return strResult
    End Function

    Private Sub insertBillData(ByVal SysParams() As String, ByVal billid As String, ByVal sXml As String, ByVal TaskID As String, ByVal TemplateVisionID As String, ByVal CREATE_USER As String, ByVal G_WS As DBBase.localhost.WebService)
        Try
            ' Holds eight "column〓value" pairs, at indexes 0 through 7.
            Dim AddData(7) As String
            AddData(0) = "BILLD_BILL_ID〓" & billid
            AddData(1) = "BILLD_XML〓" & sXml
            AddData(2) = "BILLD_FORMV_ID〓" & TemplateVisionID
            AddData(3) = "BILLD_CREATE_USER〓" & CREATE_USER
            AddData(4) = "BILLD_CREATE_DATE〓" & Format(Now, "yyyy-MM-dd HH:mm:ss")
            AddData(5) = "BILLD_LAST_USER〓" & CREATE_USER
            AddData(6) = "BILLDL_LAST_DATETIME〓" & Format(Now, "yyyy-MM-dd HH:mm:ss")

            AddData(7) = "BILLD_TASK_ID〓" & TaskID
            DBBase.AppDB.AddNew(SysParams, "TBILL_DATA", "BILLD_ID", AddData, True, G_WS)

        Catch ex As Exception
            ' Errors are reported and swallowed, so make_Bill and the loop over rows carry on.
            ShowStandardError(ex, "insertBillData")
        End Try
    End Sub

End Class
