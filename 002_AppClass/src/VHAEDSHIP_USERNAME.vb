Imports DBCommon
Public Class VHAEDSHIP_USERNAME
    Inherits DBase

    Public Sub New()
        MyBase.New("VHAEDSHIP_USERNAME")
    End Sub

    ''' <summary>
    ''' Matches USER_ID with the Like operator and joins every row as HS_NAME(USER_ID) followed by a
    ''' comma. Rows ("Manager","u1") and ("Clerk","u1") give "Manager(u1),Clerk(u1),", with the
    ''' trailing comma kept; no rows give "".
    ''' </summary>
    Public Function Get_UserHeadShip(ByVal sysParams As String(), ByVal USER_ID As String) As String
        Dim result As String = ""
        Try
            Initialize(sysParams)
            Dim collect As New ConditionCollection
            Dim item As New ConditionItem

            item = New ConditionItem
            item.FldName = "USER_ID"
            item.FldDataType = FieldDataType.FldString
            item.FldValue = USER_ID
            item.CompareOp = CompareOp.Like
            item.LogicOp = LogicOp.And
            collect.Add(item)

            Dim ds As DataSet = search(sysParams, collect)
            If ds.Tables(0).Rows.Count > 0 Then
                Dim dr As DataRow
                dr = ds.Tables(0).Rows(0)
                For Each dr In ds.Tables(0).Rows
                    result = result + dr("HS_NAME").ToString + "(" + dr("USER_ID").ToString + "),"
                Next
            End If
        Catch ex As Exception
            PreHandleBllException(sysParams, Me, "Public Function Get_UserHeadShip(ByVal sysParams As String(), ByVal USER_ID As String) As String", ex)
            Throw ex             'DL端能 try 住
        End Try
        Return result
    End Function
End Class
