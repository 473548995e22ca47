''' <summary>
''' Reads and updates rows of the TBILL table through DBBase.AppDB, keyed by BILL_ID. Queries are
''' built as condition collections, and updates are passed as arrays of "FIELD〓value" strings.
''' ProcessType "P" and Type "IVC" switch to the BILL_IVC_* columns instead of the plain ones. Every
''' method logs exceptions and returns its default (Nothing or "") instead of throwing.
''' </summary>
Public Class TBILL

    ''' <summary>
    ''' Table name shared by every query and update in this class.
    ''' </summary>
    Dim mTable As String = "TBILL"

    ''' <summary>
    ''' Returns the TBILL rows for one bill. An empty BILL_ID adds no condition, so the query has no
    ''' filter at all. Returns Nothing if the query throws.
    ''' </summary>
    Function Get_TBILL(ByVal sysParams() As String, _
    ByVal BILL_ID As String) As DataSet

        Dim ds As DataSet = Nothing

        Try
            Dim cc As New DBCommon.ConditionCollection
            Dim ci As New DBCommon.ConditionItem

            If BILL_ID <> "" Then
                ci = New DBCommon.ConditionItem
                ci.FldName = "BILL_ID"
                ci.FldDataType = DBCommon.FieldDataType.FldString
                ci.FldValue = BILL_ID
                ci.CompareOp = DBCommon.CompareOp.Equal
                ci.LogicOp = DBCommon.LogicOp.And
                cc.Add(ci)
            End If

            ds = DBBase.AppDB.QueryData(sysParams, cc, mTable)

        Catch ex As System.Exception
            Dim curMethod As String = "Public Function Get_TBILL(ByVal sysParams As String(), ByVal BILL_ID As String) As DataSet"
            DBCommon.ApplicationLog.WriteToFile(sysParams, ex, curMethod)
        End Try

        Return ds
    End Function

    ''' <summary>
    ''' Type "IVC" returns BILL_IVC_HEADSHIP and any other value returns BILL_HEADSHIP, both taken
    ''' from the first matching row. Returns "" when no row matches or on error.
    ''' </summary>
    Function Get_FormHeadShip(ByVal sysParams() As String, _
    ByVal BILL_ID As String, ByVal Type As String) As String

        Dim HeadShip As String = ""
        Try
            Dim cc As New DBCommon.ConditionCollection
            Dim ci As New DBCommon.ConditionItem
            ci.FldName = "BILL_ID"
            ci.FldDataType = DBCommon.FieldDataType.FldString
            ci.FldValue = BILL_ID
            ci.CompareOp = DBCommon.CompareOp.Equal
            ci.LogicOp = DBCommon.LogicOp.And
            cc.Add(ci)
            ' Only the two headship columns are fetched.
            Dim ds As DataSet = DBBase.AppDB.QueryData(sysParams, cc, mTable, "BILL_IVC_HEADSHIP,BILL_HEADSHIP")
            If ds.Tables(0).Rows.Count > 0 Then
                Select Case Type
                    Case "IVC"
                        HeadShip = ds.Tables(0).Rows(0).Item("BILL_IVC_HEADSHIP").ToString
                    Case Else
                        HeadShip = ds.Tables(0).Rows(0).Item("BILL_HEADSHIP").ToString
                End Select
            End If

        Catch ex As System.Exception
            Dim curMethod As String = "Public Function Get_FormHeadShip(ByVal sysParams As String()"
            DBCommon.ApplicationLog.WriteToFile(sysParams, ex, curMethod)
        End Try

        Return HeadShip
    End Function

    ''' <summary>
    ''' Writes a bill's flag, headship and BILL_OK in one update. For example, ProcessType "P",
    ''' BILL_FLAG "CANCEL" and headship "H9" give {"BILL_IVC_FLAG〓CANCEL", "BILL_IVC_HEADSHIP〓H9",
    ''' "", "", "BILL_OK〓待确定"}.
    ''' </summary>
    Sub modify_Bill_Status(ByVal sysParams() As String, _
    ByVal BILL_ID As String, ByVal BILL_FLAG As String, ByVal BILL_BUDGET_POINT As String, ByVal BILL_CURRENT_HEADSHIP As String, ByVal ProcessType As String, Optional ByVal AddHS As String = "")
        Try
            ' There are five slots. Slots 2 and 3 stay empty in every path, and slot 0 stays empty
            ' when BILL_FLAG is empty.
            Dim s(4) As String
            s(0) = ""
            If BILL_FLAG <> "" Then
                If ProcessType = "P" Then
                    s(0) = "BILL_IVC_FLAG〓" & BILL_FLAG
                Else
                    s(0) = "BILL_FLAG〓" & BILL_FLAG
                End If
            End If
            s(1) = ""
            s(2) = ""
            s(3) = ""
            s(4) = ""
            ' "CLOSE" and "NO" clear the current headship column and set BILL_OK to "待确定",
            ' ignoring BILL_CURRENT_HEADSHIP.
            If BILL_FLAG = "CLOSE" Or BILL_FLAG = "NO" Then
                If ProcessType = "P" Then
                    s(1) = "BILL_IVC_HEADSHIP〓"
                Else
                    s(1) = "BILL_CURRENT_HEADSHIP〓"
                End If
                s(4) = "BILL_OK〓待确定"
            Else
                ' For other flags, a given headship is written and an empty one clears the column.
                If BILL_CURRENT_HEADSHIP <> "" Then
                    If ProcessType = "P" Then
                        s(1) = "BILL_IVC_HEADSHIP〓" & BILL_CURRENT_HEADSHIP
                    Else
                        s(1) = "BILL_CURRENT_HEADSHIP〓" & BILL_CURRENT_HEADSHIP
                    End If
                ElseIf ProcessType = "P" Then
                    s(1) = "BILL_IVC_HEADSHIP〓"
                Else
                    s(1) = "BILL_CURRENT_HEADSHIP〓"
                End If
                If BILL_FLAG = "NO" Then
                    s(4) = "BILL_OK〓待确定"

                End If
                ' "CANCEL" keeps the headship handling above but also sets BILL_OK to "待确定".
                If BILL_FLAG = "CANCEL" Then
                    s(4) = "BILL_OK〓待确定"

                End If
            End If


            DBBase.AppDB.UpdateData(sysParams, mTable, "BILL_ID", BILL_ID, False, s)

        Catch ex As System.Exception
            Dim curMethod As String = " Public Sub modify_Bill_Status(ByVal sysParams As String(), ByVal BILL_ID As String, ByVal BILL_FLAG As String)"
            DBCommon.ApplicationLog.WriteToFile(sysParams, ex, curMethod)
        End Try
    End Sub
    ''' <summary>
    ''' Each image column is only given a "FIELD〓value" entry when its argument is non-empty.
    ''' Otherwise its slot stays "".
    ''' </summary>
    Sub modify_Bill_Image(ByVal sysParams() As String, _
    ByVal BILL_ID As String, ByVal BILL_IMAGE As String, ByVal BILL_IVC_IMAGE As String)
        Try
            Dim s(1) As String
            s(0) = ""
            If BILL_IMAGE <> "" Then
                s(0) = "BILL_IMAGE〓" & BILL_IMAGE
            End If
            s(1) = ""
            If BILL_IVC_IMAGE <> "" Then
                s(1) = "BILL_IVC_IMAGE〓" & BILL_IVC_IMAGE
            End If

            DBBase.AppDB.UpdateData(sysParams, mTable, "BILL_ID", BILL_ID, False, s)

        Catch ex As System.Exception
            Dim curMethod As String = "Public Sub modify_Bill_Image(ByVal sysParams As String(), ByVal BILL_ID As String, ByVal BILL_IMAGE As String, ByVal BILL_IVC_IMAGE As String)"
            DBCommon.ApplicationLog.WriteToFile(sysParams, ex, curMethod)
        End Try
    End Sub
End Class
