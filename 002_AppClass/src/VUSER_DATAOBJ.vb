Imports DBCommon
''' <summary>
''' Both methods filter the role and object source by user and catalog. The first returns the
''' matching rows; the second returns a list string built from them.
''' </summary>
Public Class VUSER_DATAOBJ
    Inherits DBase

    Public Sub New()
        MyBase.New("VWEF_U_DATAOBJ")
    End Sub

    ''' <summary>
    ''' Returns rows where ROLEU_USER equals the user and ROLEO_OBJECT_CATALOG equals strType. Both
    ''' conditions are always added and ANDed, so an empty strType is matched as a value.
    ''' </summary>
    Public Function Get_UserDataObj(ByVal sysParams As String(), ByVal USER_ID As String, ByVal strType As String) As DataSet
        Try
            Initialize(sysParams)
            Dim collect As New ConditionCollection
            Dim item As New ConditionItem

            item = New ConditionItem
            item.FldName = "ROLEU_USER"
            item.FldDataType = FieldDataType.FldString
            item.FldValue = USER_ID
            item.CompareOp = CompareOp.Equal
            item.LogicOp = LogicOp.And
            collect.Add(item)
            item = New ConditionItem
            item.FldName = "ROLEO_OBJECT_CATALOG"
            item.FldDataType = FieldDataType.FldString
            item.FldValue = strType
            item.CompareOp = CompareOp.Equal
            item.LogicOp = LogicOp.And
            collect.Add(item)
            Return search(sysParams, collect)
        Catch ex As Exception
            PreHandleBllException(sysParams, Me, "Public Function Get_UserDataObj(ByVal sysParams As String(), ByVal USER_ID As String) As DataSet", ex)
            Throw ex             'DL端能 try 住
        End Try
    End Function

    ''' <summary>
    ''' Runs the same two-condition search as Get_UserDataObj but returns only the ROLEO_OBJECT
    ''' values, as one string shaped like a SQL IN list.
    ''' </summary>
    Public Function Get_UserProcessID(ByVal sysParams As String(), ByVal USER_ID As String, ByVal strType As String) As String
        Dim result As String = ""
        Try
            Initialize(sysParams)
            Dim collect As New ConditionCollection
            Dim item As New ConditionItem

            item = New ConditionItem
            item.FldName = "ROLEU_USER"
            item.FldDataType = FieldDataType.FldString
            item.FldValue = USER_ID
            item.CompareOp = CompareOp.Equal
            item.LogicOp = LogicOp.And
            collect.Add(item)
            item = New ConditionItem
            item.FldName = "ROLEO_OBJECT_CATALOG"
            item.FldDataType = FieldDataType.FldString
            item.FldValue = strType
            item.CompareOp = CompareOp.Equal
            item.LogicOp = LogicOp.And
            collect.Add(item)
            Dim ds As DataSet = search(sysParams, collect)
            If ds.Tables(0).Rows.Count > 0 Then
                Dim dr As DataRow
                dr = ds.Tables(0).Rows(0)
                For Each dr In ds.Tables(0).Rows
                    ' Each object is quoted and followed by a comma; objects P1 and P2 build
                    ' "'P1','P2',".
                    result = result + "'" + dr("ROLEO_OBJECT").ToString + "',"
                Next
            End If
            If result <> "" Then
                ' Left drops the trailing comma and parentheses are added, so "'P1','P2'," becomes
                ' "('P1','P2')". With no rows the result stays "" rather than "()", so callers
                ' must check for empty before using it.
                result = "(" + Left(result, result.Length - 1) + ")"
            End If
        Catch ex As Exception
            PreHandleBllException(sysParams, Me, "Public Function Get_UserProcessID(ByVal sysParams As String(), ByVal USER_ID As String, ByVal strType As String) As String", ex)
            Throw ex             'DL端能 try 住
        End Try
        Return result


    End Function
End Class
