' Turns the users assigned to a headship in TUSER_HEADSHIP into one delimited string. It searches
' by USERH_HEADSHIP and concatenates each USERH_USER value.
Option Explicit On 

Imports System.Web

Public Class TUSER_HEADSHIP
    Inherits DBCommon.DBase
    Public Sub New()
        MyBase.New("TUSER_HEADSHIP")
    End Sub

    Public Function Get_HEADSHIP_USER(ByVal sysParams() As String, ByVal USERH_HEADSHIP As String) As String
        Dim rtnstr As String = ""
        Try
            Initialize(sysParams)
            Dim Cons As New DBCommon.ConditionCollection
            Dim Con As New DBCommon.ConditionItem
            ' An empty headship adds no condition, so the users from every row are concatenated.
            If USERH_HEADSHIP <> "" Then
                Con = New DBCommon.ConditionItem
                Con.FldName = "USERH_HEADSHIP"
                Con.FldDataType = DBCommon.FieldDataType.FldString
                Con.FldValue = USERH_HEADSHIP
                Con.CompareOp = DBCommon.CompareOp.Equal
                Con.LogicOp = DBCommon.LogicOp.And
                Cons.Add(Con)
            End If
            Dim ds As DataSet = Me.Search(sysParams, Cons)
            If ds.Tables(0).Rows.Count > 0 Then
                Dim dr As DataRow = ds.Tables(0).Rows(0)
                For Each dr In ds.Tables(0).Rows
                    ' Each id is wrapped on both sides, so users u1 and u2 give "▓u1▓▓u2▓", and a
                    ' search for "▓u1▓" matches whole ids only. When there are no rows, the result
                    ' is "".
                    rtnstr = rtnstr & "▓" & dr("USERH_USER").ToString & "▓"
                Next
            End If
        Catch ex As Exception
            PreHandleBllException(sysParams, Me, "Public Function Get_HEADSHIP_USER(ByVal sysParams As String()", ex)
            Throw ex
        End Try
        Return rtnstr
    End Function

End Class
