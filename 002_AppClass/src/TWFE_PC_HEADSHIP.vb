Imports DBCommon
''' <summary>
''' Each public method builds a ConditionCollection or FieldCollection and hands it to the inherited
''' search, Add or Delete for the table named in the constructor. Failures go to
''' PreHandleBllException and are then rethrown.
''' </summary>
Public Class TWFE_PC_HEADSHIP
    Inherits DBase

    Public Sub New()
        MyBase.new("TWFE_PC_HEADSHIP")
    End Sub

    ''' <summary>
    ''' Returns all rows whose PC_HEADSHIP_PC_ID equals the argument. An empty argument adds no
    ''' condition, so search runs with an empty collection.
    ''' </summary>
    Public Function Get_PC_THEADSHIP(ByVal sysParams As String(), ByVal PC_HEADSHIP_PC_ID As String) As DataSet
        Try
            Initialize(sysParams)
            Dim collect As New ConditionCollection
            Dim item As New ConditionItem

            If PC_HEADSHIP_PC_ID <> "" Then
                item = New ConditionItem
                item.FldName = "PC_HEADSHIP_PC_ID"
                item.FldDataType = FieldDataType.FldString
                item.FldValue = PC_HEADSHIP_PC_ID
                item.CompareOp = CompareOp.Equal
                item.LogicOp = LogicOp.And
                collect.Add(item)
            End If
            Return search(sysParams, collect)
        Catch ex As Exception
            PreHandleBllException(sysParams, Me, "Public Function Get_PC_THEADSHIP(ByVal sysParams As String()", ex)
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' Concatenates the PC_HEADSHIP_HS_ID of every matching row, each followed by "▓". For example,
    ''' rows with HS ids "A" and "B" give "A▓B▓", keeping the trailing separator, and no rows give
    ''' "". An empty PC id adds no condition.
    ''' </summary>
    Public Function Get_PC_THEADSHIP_LIST(ByVal sysParams As String(), ByVal PC_HEADSHIP_PC_ID As String) As String
        Dim result As String = ""
        Try
            Initialize(sysParams)
            Dim collect As New ConditionCollection
            Dim item As New ConditionItem

            If PC_HEADSHIP_PC_ID <> "" Then
                item = New ConditionItem
                item.FldName = "PC_HEADSHIP_PC_ID"
                item.FldDataType = FieldDataType.FldString
                item.FldValue = PC_HEADSHIP_PC_ID
                item.CompareOp = CompareOp.Equal
                item.LogicOp = LogicOp.And
                collect.Add(item)
            End If
            Dim ds As DataSet = search(sysParams, collect)
            If ds.Tables(0).Rows.Count > 0 Then
                Dim dr As DataRow
                dr = ds.Tables(0).Rows(0)
                For Each dr In ds.Tables(0).Rows
                    result = result + dr("PC_HEADSHIP_HS_ID").ToString + "▓"
                Next
            End If
        Catch ex As Exception
            PreHandleBllException(sysParams, Me, "Public Function Get_PC_THEADSHIP(ByVal sysParams As String()", ex)
            Throw ex
        End Try
        Return result
    End Function
    ''' <summary>
    ''' Fills a new row on the structure from GetStruct, so the columns match the table, and returns
    ''' whatever the inherited Add returns. No try block wraps this method, so errors reach the
    ''' caller without passing through PreHandleBllException.
    ''' </summary>
    Public Function Add_PC_HEADSHIP(ByVal sysParams As String(), ByVal PC_HEADSHIP_PC_ID As String, ByVal PC_HEADSHIP_HS_ID As String) As DataSet
        Dim ds As DataSet = GetStruct(sysParams)
        Dim r As New Random
        Dim dr As DataRow
        dr = ds.Tables(0).NewRow
        ' The code is the current time formatted as yyyyMMddHHmmss followed by g_AppCount. With a
        ' counter of 7, it is the 14-digit stamp plus "7".
        dr("PC_HEADSHIP_CODE") = Format(Now(), "yyyyMMddHHmmss") & g_AppCount.ToString
        dr("PC_HEADSHIP_PC_ID") = PC_HEADSHIP_PC_ID
        dr("PC_HEADSHIP_HS_ID") = PC_HEADSHIP_HS_ID
        ds.Tables(0).Rows.Add(dr)
        ' Advancing the counter after each add gives two adds in the same second different
        ' suffixes, for example stamp & "7" then stamp & "8".
        g_AppCount = g_AppCount + 1
        Return Me.Add(sysParams, ds)
    End Function

    ''' <summary>
    ''' Overload taking both ids. Both conditions are added unconditionally and ANDed, so an empty
    ''' argument is passed to search as a value to match rather than being skipped as in the
    ''' one-argument overload.
    ''' </summary>
    Public Function Get_PC_THEADSHIP(ByVal sysParams As String(), _
                                        ByVal PC_HEADSHIP_PC_ID As String, _
                                        ByVal PC_HEADSHIP_HS_ID As String) As DataSet
        Try
            Initialize(sysParams)
            Dim collect As New ConditionCollection
            Dim item As New ConditionItem
            item = New ConditionItem
            item.FldName = "PC_HEADSHIP_PC_ID"
            item.FldDataType = FieldDataType.FldString
            item.FldValue = PC_HEADSHIP_PC_ID
            item.CompareOp = CompareOp.Equal
            item.LogicOp = LogicOp.And
            collect.Add(item)

            item = New ConditionItem
            item.FldName = "PC_HEADSHIP_HS_ID"
            item.FldDataType = FieldDataType.FldString
            item.FldValue = PC_HEADSHIP_HS_ID
            item.CompareOp = CompareOp.Equal
            item.LogicOp = LogicOp.And
            collect.Add(item)

            Return search(sysParams, collect)
        Catch ex As Exception
            PreHandleBllException(sysParams, Me, "Public Function Get_PC_THEADSHIP(ByVal sysParams As String()", ex)
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' Deletes by the PC_HEADSHIP_ID key through the inherited Delete. It uses a FieldCollection of
    ''' key fields rather than a ConditionCollection and returns Delete's result.
    ''' </summary>
    Public Function del_Headship(ByVal sysParams As String(), ByVal PC_HEADSHIP_ID As String) As Boolean
        Try
            Dim fieldcoll As New FieldCollection
            Dim field As Field
            field = New Field
            field.FldName = "PC_HEADSHIP_ID"
            field.FldDataType = FieldDataType.FldString
            field.FldValue = PC_HEADSHIP_ID
            fieldcoll.Add(field)
            Return MyBase.Delete(sysParams, fieldcoll)
        Catch ex As Exception
            PreHandleBllException(sysParams, Me, "Public Function del_Headship(ByVal sysParams As String(), ByVal PC_HEADSHIP_ID As String) As Boolean", ex)
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Removes every row for one PC id. It first searches for the rows, then calls del_Headship
    ''' once per row with its PC_HEADSHIP_ID, so each row is a separate Delete call.
    ''' </summary>
    Public Sub del_SourceHShip(ByVal sysParams As String(), ByVal PC_HEADSHIP_PC_ID As String)
        Try
            Initialize(sysParams)
            Dim collect As New ConditionCollection
            Dim item As New ConditionItem
            item = New ConditionItem
            item.FldName = "PC_HEADSHIP_PC_ID"
            item.FldDataType = FieldDataType.FldString
            item.FldValue = PC_HEADSHIP_PC_ID
            item.CompareOp = CompareOp.Equal
            item.LogicOp = LogicOp.And
            collect.Add(item)
            Dim ds As DataSet = Search(sysParams, collect)
            If ds.Tables(0).Rows.Count > 0 Then
                Dim dr As DataRow
                dr = ds.Tables(0).Rows(0)
                For Each dr In ds.Tables(0).Rows
                    ' If one delete throws, the loop stops there; rows deleted in earlier
                    ' iterations are not restored by this method.
                    del_Headship(sysParams, dr("PC_HEADSHIP_ID").ToString)
                Next
            End If
        Catch ex As Exception
            PreHandleBllException(sysParams, Me, "Public Function Get_PC_THEADSHIP(ByVal sysParams As String()", ex)
            Throw ex
        End Try
    End Sub
End Class
