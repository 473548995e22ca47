' Reads THEADSHIP rows, always limited to HEADSHIP_ACTIVE equal to "Y". Get_THEADSHIP can narrow
' by parent headship to list children, and Get_USER_THEADSHIP can narrow by HEADSHIP_ID.
' Get_UpHEADSHIP runs the same id search but returns only the HEADSHIP_PARENT_HEADSHIP value of
' the first row. Each method initialises with sysParams first and sends failures to
' PreHandleBllException before rethrowing.
Option Explicit On 

Imports System.Web

Public Class THEADSHIP
    Inherits DBCommon.DBase
    Public Sub New()
        MyBase.New("THEADSHIP")
    End Sub
    '获取THEADSHIP数据 并且有父子级关系
    Public Function Get_THEADSHIP(ByVal sysParams() As String, ByVal HEADSHIP_PARENT_HEADSHIP As String) As DataSet
        Try
            Initialize(sysParams)
            Dim Cons As New DBCommon.ConditionCollection
            Dim Con As New DBCommon.ConditionItem
            ' In all three methods the active filter is added first, and any caller filter is
            ' added after it.
            Con.FldName = "HEADSHIP_ACTIVE"
            Con.FldDataType = DBCommon.FieldDataType.FldString
            Con.FldValue = "Y"
            Con.CompareOp = DBCommon.CompareOp.Equal
            Con.LogicOp = DBCommon.LogicOp.And
            Cons.Add(Con)
            ' With an empty parent id only the active condition remains, so every active headship
            ' is asked for, whatever its parent.
            If HEADSHIP_PARENT_HEADSHIP <> "" Then
                Con = New DBCommon.ConditionItem
                Con.FldName = "HEADSHIP_PARENT_HEADSHIP"
                Con.FldDataType = DBCommon.FieldDataType.FldString
                Con.FldValue = HEADSHIP_PARENT_HEADSHIP
                Con.CompareOp = DBCommon.CompareOp.Equal
                Con.LogicOp = DBCommon.LogicOp.And
                Cons.Add(Con)
            End If
            Return Me.Search(sysParams, Cons)
        Catch ex As Exception
            PreHandleBllException(sysParams, Me, "Public Function Get_User(ByVal sysParams As String()", ex)
            Throw ex
        End Try
    End Function


    Public Function Get_USER_THEADSHIP(ByVal sysParams() As String, ByVal HEADSHIP_ID As String) As DataSet
        Try
            Initialize(sysParams)
            Dim Cons As New DBCommon.ConditionCollection
            Dim Con As New DBCommon.ConditionItem
            Con.FldName = "HEADSHIP_ACTIVE"
            Con.FldDataType = DBCommon.FieldDataType.FldString
            Con.FldValue = "Y"
            Con.CompareOp = DBCommon.CompareOp.Equal
            Con.LogicOp = DBCommon.LogicOp.And
            Cons.Add(Con)
            ' Skipping the id condition for an empty id turns this into a list of all active
            ' headships.
            If HEADSHIP_ID <> "" Then
                Con = New DBCommon.ConditionItem
                Con.FldName = "HEADSHIP_ID"
                Con.FldDataType = DBCommon.FieldDataType.FldString
                Con.FldValue = HEADSHIP_ID
                Con.CompareOp = DBCommon.CompareOp.Equal
                Con.LogicOp = DBCommon.LogicOp.And
                Cons.Add(Con)
            End If
            Return Me.Search(sysParams, Cons)
        Catch ex As Exception
            PreHandleBllException(sysParams, Me, "Public Function Get_USER_THEADSHIP(ByVal sysParams As String()", ex)
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Declared without an access modifier, which makes it Public in a VB class. Returns "" when no
    ''' active headship matches the id, or when its parent column is empty or DBNull.
    ''' </summary>
    Function Get_UpHEADSHIP(ByVal sysParams() As String, ByVal HEADSHIP_ID As String) As String
        Dim rtnstr As String = ""
        Try
            Initialize(sysParams)
            Dim Cons As New DBCommon.ConditionCollection
            Dim Con As New DBCommon.ConditionItem
            Con.FldName = "HEADSHIP_ACTIVE"
            Con.FldDataType = DBCommon.FieldDataType.FldString
            Con.FldValue = "Y"
            Con.CompareOp = DBCommon.CompareOp.Equal
            Con.LogicOp = DBCommon.LogicOp.And
            Cons.Add(Con)
            ' With an empty id no id filter is added, so the parent of whichever active row comes
            ' first is returned.
            If HEADSHIP_ID <> "" Then
                Con = New DBCommon.ConditionItem
                Con.FldName = "HEADSHIP_ID"
                Con.FldDataType = DBCommon.FieldDataType.FldString
                Con.FldValue = HEADSHIP_ID
                Con.CompareOp = DBCommon.CompareOp.Equal
                Con.LogicOp = DBCommon.LogicOp.And
                Cons.Add(Con)
            End If
            Dim ds As DataSet = Me.Search(sysParams, Cons)
            If ds.Tables(0).Rows.Count > 0 Then
                ' Only the first row is read; any further rows returned for the same HEADSHIP_ID
                ' are ignored.
                rtnstr = ds.Tables(0).Rows(0)("HEADSHIP_PARENT_HEADSHIP").ToString
            End If
        Catch ex As Exception
            PreHandleBllException(sysParams, Me, "Public Function Get_UpHEADSHIP(ByVal sysParams As String()", ex)
            Throw ex
        End Try
        Return rtnstr
    End Function
End Class
