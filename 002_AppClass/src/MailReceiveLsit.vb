''' <summary>
''' Reads and inserts rows of the TWFE_MAIL_RESEIVE_LIST table through the DBCommon.DBase base
''' class. The query builds an AND-joined condition list from optional status and id filters plus a
''' fixed MAIL_RL_FLAG filter, then calls Search. The insert takes a row shaped by GetStruct, gives
''' it a generated code, fills the columns from the arguments and passes the DataSet to Add.
''' </summary>
Public Class MailReceiveLsit
    Inherits DBCommon.DBase

    ''' <summary>
    ''' Shared by all instances and used only under SyncLock, because Random is not thread-safe; it
    ''' supplies the three-digit suffix of each row code.
    ''' </summary>
    Private Shared ReadOnly m_codeRandom As New Random

    Public Sub New()
        MyBase.new("TWFE_MAIL_RESEIVE_LIST")
    End Sub
    ''' <summary>
    ''' An empty MAIL_RL_STATUS or MAIL_RL_ID adds no condition for that column, so a call with both
    ''' empty returns every row whose flag is "0".
    ''' </summary>
    Public Function Get_MAIL_RESEIVE_LIST(ByVal sysParams As String(), ByVal MAIL_RL_STATUS As String, Optional ByVal MAIL_RL_ID As String = "") As DataSet
        Try
            Me.Initialize(sysParams)
            Dim acs As New DBCommon.ConditionCollection
            Dim aci As New DBCommon.ConditionItem
            If MAIL_RL_STATUS <> "" Then
                Dim item As New DBCommon.ConditionItem
                With item
                    .FldName = "MAIL_RL_STATUS"
                    .FldDataType = DBCommon.FieldDataType.FldString
                    .FldValue = MAIL_RL_STATUS
                    .CompareOp = DBCommon.CompareOp.Equal
                    .LogicOp = DBCommon.LogicOp.And
                End With
                acs.Add(item)

            End If

            If MAIL_RL_ID <> "" Then
                Dim item As New DBCommon.ConditionItem
                With item
                    .FldName = "MAIL_RL_ID"
                    .FldDataType = DBCommon.FieldDataType.FldString
                    .FldValue = MAIL_RL_ID
                    .CompareOp = DBCommon.CompareOp.Equal
                    .LogicOp = DBCommon.LogicOp.And
                End With
                acs.Add(item)

            End If
            ' This condition is always added, so rows with any other MAIL_RL_FLAG value are never
            ' returned.
            Dim item1 As New DBCommon.ConditionItem
            With item1
                .FldName = "MAIL_RL_FLAG"
                .FldDataType = DBCommon.FieldDataType.FldString
                .FldValue = "0"
                .CompareOp = DBCommon.CompareOp.Equal
                .LogicOp = DBCommon.LogicOp.And
            End With
            acs.Add(item1)


            Return MyBase.Search(sysParams, acs)

        Catch ex As Exception
            ' The base class handler gets the exception with a fixed signature text, and the
            ' exception is then thrown on to the caller.
            Me.PreHandleBllException(sysParams, Me, "Public Function Get_MAIL_RESEIVE_LIST(ByVal sysParams As String(), ByVal MAIL_RL_STATUS As String) As DataSet", ex)
            Throw ex
        End Try


    End Function

    ''' <summary>
    ''' There is no Try block here, so errors from GetStruct or Add reach the caller without going
    ''' through the base class handler.
    ''' </summary>
    Public Sub Add_MAIL_RESEIVE_LIST(ByVal sysParams As String(), ByVal MAIL_RL_FROM As String, ByVal MAIL_RL_FROM_NAME As String, ByVal MAIL_RL_TO As String, ByVal MAIL_RL_TO_NAME As String, ByVal MAIL_RL_TYPE As String, ByVal MAIL_RL_SIZE As String, ByVal MAIL_RL_STATUS As String, ByVal MAIL_RL_SUBJECT As String, ByVal MAIL_RL_TEXTBODY As String, ByVal MAIL_RL_HTMLBODY As String, ByVal MAIL_RL_ATTACH As String, ByVal MAIL_RL_CHARSET As String, ByVal MAIL_RL_REMARK As String)


        Dim st As DataSet = MyBase.GetStruct(sysParams)
        Dim dr As DataRow = st.Tables(0).NewRow
        SyncLock m_codeRandom
            ' The code is the local time to the second as 14 digits, followed by Random.Next(100,
            ' 999), which gives 100 to 998, so every code is 17 digits long.
            dr.Item("MAIL_RL_CODE") = Format(Now, "yyyyMMddHHmmss") & m_codeRandom.Next(100, 999).ToString
        End SyncLock
        dr("MAIL_RL_FROM") = MAIL_RL_FROM
        dr("MAIL_RL_FROM_NAME") = MAIL_RL_FROM_NAME
        dr("MAIL_RL_TO") = MAIL_RL_TO
        dr("MAIL_RL_TO_NAME") = MAIL_RL_TO_NAME
        dr("MAIL_RL_TYPE") = MAIL_RL_TYPE
        dr("MAIL_RL_SIZE") = MAIL_RL_SIZE
        dr("MAIL_RL_STATUS") = MAIL_RL_STATUS
        dr("MAIL_RL_SUBJECT") = MAIL_RL_SUBJECT
        dr("MAIL_RL_TEXTBODY") = MAIL_RL_TEXTBODY
        dr("MAIL_RL_HTMLBODY") = MAIL_RL_HTMLBODY
        dr("MAIL_RL_ATTACH") = MAIL_RL_ATTACH
        dr("MAIL_RL_CHARSET") = MAIL_RL_CHARSET
        dr("MAIL_RL_REMARK") = MAIL_RL_REMARK

        ' The new row has to be in the table before Add, because Add receives the whole DataSet
        ' and not the row.
        st.Tables(0).Rows.Add(dr)
        MyBase.Add(sysParams, st)
    End Sub

End Class
