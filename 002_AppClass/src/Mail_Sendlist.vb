''' <summary>
''' Queries, inserts and updates rows of the TWFE_MAIL_SENDLIST table through DBCommon.DBase.
''' Get_MAIL_SENDLIST filters by optional status and id, Get_MAIL_NoSENDLIST picks rows in status N
''' or F with fewer than three sends, Add_MAIL_SENDLIST creates a row with a generated code, and
''' modify_MailStatus rewrites the status and send count of one row found by key. Both queries also
''' require MAIL_SL_FLAG to be "0".
''' </summary>
Public Class Mail_Sendlist
    Inherits DBCommon.DBase

    ''' <summary>
    ''' One Random for all instances, used only under SyncLock, since Random is not thread-safe; it
    ''' gives the three-digit suffix of each code.
    ''' </summary>
    Private Shared ReadOnly m_codeRandom As New Random

    Public Sub New()
        MyBase.new("TWFE_MAIL_SENDLIST")
    End Sub
    ''' <summary>
    ''' An empty MAIL_SL_STATUS or MAIL_SL_ID drops that condition, so with both empty the result is
    ''' every row whose flag is "0".
    ''' </summary>
    Public Function Get_MAIL_SENDLIST(ByVal sysParams As String(), ByVal MAIL_SL_STATUS As String, Optional ByVal MAIL_SL_ID As String = "") As DataSet
        Try
            Me.Initialize(sysParams)
            Dim acs As New DBCommon.ConditionCollection
            Dim aci As New DBCommon.ConditionItem
            If MAIL_SL_STATUS <> "" Then
                Dim item As New DBCommon.ConditionItem
                With item
                    .FldName = "MAIL_SL_STATUS"
                    .FldDataType = DBCommon.FieldDataType.FldString
                    .FldValue = MAIL_SL_STATUS
                    .CompareOp = DBCommon.CompareOp.Equal
                    .LogicOp = DBCommon.LogicOp.And
                End With
                acs.Add(item)

            End If

            If MAIL_SL_ID <> "" Then
                Dim item As New DBCommon.ConditionItem
                With item
                    .FldName = "MAIL_SL_ID"
                    .FldDataType = DBCommon.FieldDataType.FldString
                    .FldValue = MAIL_SL_ID
                    .CompareOp = DBCommon.CompareOp.Equal
                    .LogicOp = DBCommon.LogicOp.And
                End With
                acs.Add(item)

            End If
            ' This condition is always added, so rows with another MAIL_SL_FLAG value never
            ' appear.
            Dim item1 As New DBCommon.ConditionItem
            With item1
                .FldName = "MAIL_SL_FLAG"
                .FldDataType = DBCommon.FieldDataType.FldString
                .FldValue = "0"
                .CompareOp = DBCommon.CompareOp.Equal
                .LogicOp = DBCommon.LogicOp.And
            End With
            acs.Add(item1)


            Return MyBase.Search(sysParams, acs)

        Catch ex As Exception
            Me.PreHandleBllException(sysParams, Me, "Public Function Get_MAIL_SENDLIST(ByVal sysParams As String(), ByVal MAIL_SL_STATUS As String) As DataSet", ex)
            Throw ex
        End Try


    End Function
    ''' <summary>
    ''' Takes no filter arguments and returns the rows that can be tried again: status N or F, send
    ''' count below 3 and flag "0".
    ''' </summary>
    Public Function Get_MAIL_NoSENDLIST(ByVal sysParams As String()) As DataSet
        Try
            Me.Initialize(sysParams)
            Dim acs As New DBCommon.ConditionCollection
            Dim aci As New DBCommon.ConditionItem

            Dim item As New DBCommon.ConditionItem
            With item
                .FldName = "MAIL_SL_STATUS"
                .FldDataType = DBCommon.FieldDataType.FldString
                ' With CompareOp.In the value is a ready-made parenthesised list of the two quoted
                ' status codes, so a row in either status matches.
                .FldValue = "('N','F')"
                .CompareOp = DBCommon.CompareOp.In
                .LogicOp = DBCommon.LogicOp.And
            End With
            acs.Add(item)

            Dim iteml As New DBCommon.ConditionItem
            With iteml
                .FldName = "MAIL_SL_SEND_COUNT"
                ' The count is compared as a number, so counts 0, 1 and 2 pass and a row that has
                ' reached 3 sends drops out.
                .FldDataType = DBCommon.FieldDataType.FldNumber
                .FldValue = "3"
                .CompareOp = DBCommon.CompareOp.LessThan
                .LogicOp = DBCommon.LogicOp.And
            End With
            acs.Add(iteml)

            Dim item1 As New DBCommon.ConditionItem
            With item1
                .FldName = "MAIL_SL_FLAG"
                .FldDataType = DBCommon.FieldDataType.FldString
                .FldValue = "0"
                .CompareOp = DBCommon.CompareOp.Equal
                .LogicOp = DBCommon.LogicOp.And
            End With
            acs.Add(item1)


            Return MyBase.Search(sysParams, acs)

        Catch ex As Exception
            Me.PreHandleBllException(sysParams, Me, "Public Function Get_MAIL_SENDLIST(ByVal sysParams As String(), ByVal MAIL_SL_STATUS As String) As DataSet", ex)
            Throw ex
        End Try


    End Function
    ''' <summary>
    ''' No Try block and no send count: MAIL_SL_SEND_COUNT keeps whatever the new row from GetStruct
    ''' holds.
    ''' </summary>
    Public Sub Add_MAIL_SENDLIST(ByVal sysParams As String(), ByVal MAIL_SL_FORM As String, ByVal MAIL_SL_TO As String, ByVal MAIL_SL_CC As String, ByVal MAIL_SL_BCC As String, ByVal MAIL_SL_TYPE As String, ByVal MAIL_SL_SIZE As String, ByVal MAIL_SL_STATUS As String, ByVal MAIL_SL_SUBJECT As String, ByVal MAIL_SL_PRI As String, ByVal MAIL_SL_CHARSET As String, ByVal MAIL_SL_TEXTBODY As String, ByVal MAIL_SL_HTMLBODY As String, ByVal MAIL_SL_ATTACH As String, ByVal MAIL_SL_CONTENT As String, ByVal MAIL_SL_ONTIME As String, ByVal MAIL_SL_REMARK As String)


        Dim st As DataSet = MyBase.GetStruct(sysParams)
        Dim dr As DataRow = st.Tables(0).NewRow
        SyncLock m_codeRandom
            ' 14 digits of local time to the second plus a suffix from 100 to 998, giving a
            ' 17-digit code.
            dr.Item("MAIL_SL_CODE") = Format(Now, "yyyyMMddHHmmss") & m_codeRandom.Next(100, 999).ToString
        End SyncLock
        dr("MAIL_SL_FORM") = MAIL_SL_FORM
        dr("MAIL_SL_TO") = MAIL_SL_TO
        dr("MAIL_SL_CC") = MAIL_SL_CC
        dr("MAIL_SL_BCC") = MAIL_SL_BCC
        dr("MAIL_SL_TYPE") = MAIL_SL_TYPE
        dr("MAIL_SL_SIZE") = MAIL_SL_SIZE
        dr("MAIL_SL_STATUS") = MAIL_SL_STATUS
        dr("MAIL_SL_SUBJECT") = MAIL_SL_SUBJECT
        dr("MAIL_SL_PRI") = MAIL_SL_PRI
        dr("MAIL_SL_CHARSET") = MAIL_SL_CHARSET
        dr("MAIL_SL_TEXTBODY") = MAIL_SL_TEXTBODY
        dr("MAIL_SL_HTMLBODY") = MAIL_SL_HTMLBODY
        dr("MAIL_SL_ATTACH") = MAIL_SL_ATTACH
        dr("MAIL_SL_CONTENT") = MAIL_SL_CONTENT
        dr("MAIL_SL_ONTIME") = MAIL_SL_ONTIME
        dr("MAIL_SL_REMARK") = MAIL_SL_REMARK

        st.Tables(0).Rows.Add(dr)
        ' Add receives the whole DataSet, so the row must already be in its first table.
        MyBase.Add(sysParams, st)
    End Sub

    ''' <summary>
    ''' Looks up one row by MAIL_SL_ID with GetItemByKey, changes it in place and saves it with
    ''' Update; an id with no row raises ACException with code 01.002.00003, which the Catch passes
    ''' to the handler and rethrows.
    ''' </summary>
    Public Sub modify_MailStatus(ByVal sysParams As String(), ByVal MAIL_SL_ID As String, ByVal SEND_COUNT As Integer, ByVal MAIL_SL_STATUS As String)

        Try
            Dim fc As New DBCommon.FieldCollection
            Dim ds As DataSet
            Dim f As New DBCommon.Field

            f.FldName = "MAIL_SL_ID"
            f.FldDataType = DBCommon.FieldDataType.FldString
            f.FldValue = MAIL_SL_ID
            fc.Add(f)

            ds = MyBase.GetItemByKey(sysParams, fc)

            If ds.Tables(0).Rows.Count > 0 Then
                ' BeginEdit and EndEdit wrap both field changes as one edit of the row before
                ' Update reads the DataSet.
                ds.Tables(0).Rows(0).BeginEdit()

                ds.Tables(0).Rows(0).Item("MAIL_SL_STATUS") = MAIL_SL_STATUS
                ' A count of zero or below leaves the stored send count as it was, so a caller can
                ' change only the status; SEND_COUNT 2 stores the text "2".
                If SEND_COUNT > 0 Then
                    ds.Tables(0).Rows(0).Item("MAIL_SL_SEND_COUNT") = SEND_COUNT.ToString
                End If

                ds.Tables(0).Rows(0).EndEdit()

                MyBase.Update(sysParams, ds)
            Else
                Throw New DBCommon.ACException(sysParams, "01.002.00003")
            End If

        Catch ex As Exception
            PreHandleBllException(sysParams, Me, "Public Sub modify_P_Status", ex)
            Throw ex
        End Try

    End Sub
End Class
