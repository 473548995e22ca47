Imports DBCommon
''' <summary>
''' Both queries run against the VHEADSHIP_USER source through the inherited search and rethrow
''' after PreHandleBllException.
''' </summary>
Public Class VHEADSHIP_USER
    Inherits DBase

    Public Sub New()
        MyBase.New("VHEADSHIP_USER")
    End Sub

    ''' <summary>
    ''' Filters on USER_HEADSHIP with the In operator after trimming surrounding spaces from the
    ''' argument. An empty argument adds no condition, so every row of the source is returned.
    ''' </summary>
    Public Function Get_THEADSHIP_USER(ByVal sysParams As String(), ByVal USER_HEADSHIP As String) As DataSet
        Try
            Initialize(sysParams)
            Dim collect As New ConditionCollection
            Dim item As New ConditionItem

            If USER_HEADSHIP <> "" Then
                item = New ConditionItem
                item.FldName = "USER_HEADSHIP"
                item.FldDataType = FieldDataType.FldString
                item.FldValue = USER_HEADSHIP.Trim
                item.CompareOp = CompareOp.In
                item.LogicOp = LogicOp.And
                collect.Add(item)
            End If

            Return search(sysParams, collect)
        Catch ex As Exception
            PreHandleBllException(sysParams, Me, "Public Function Get_THEADSHIP_USER(ByVal sysParams As String()", ex)
            Throw ex             'DL端能 try 住
        End Try
    End Function
    ''' <summary>
    ''' Always adds a Like condition on USER_ID, even for an empty argument. How the pattern is
    ''' formed is left to the inherited search.
    ''' </summary>
    Public Function Get_USERList(ByVal sysParams As String(), ByVal UserID As String) As DataSet
        Try
            Initialize(sysParams)
            Dim collect As New ConditionCollection
            Dim item As New ConditionItem
            item = New ConditionItem
            item.FldName = "USER_ID"
            item.FldDataType = FieldDataType.FldString
            item.FldValue = UserID
            item.CompareOp = CompareOp.Like
            item.LogicOp = LogicOp.And
            collect.Add(item)
            Return search(sysParams, collect)
        Catch ex As Exception
            PreHandleBllException(sysParams, Me, "Public Function Get_USERList(ByVal sysParams As String(), ByVal UserID As String) As DataSet", ex)
            Throw ex             'DL端能 try 住
        End Try
    End Function


End Class
