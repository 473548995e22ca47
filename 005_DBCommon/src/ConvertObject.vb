''' <summary>
''' Shared helpers that turn a loosely typed value into a Decimal, Integer or DateTime; callers pass
''' the system parameter array along with the value. Each helper returns zero or the default value
''' for Nothing, otherwise uses the matching System.Convert method. Any exception becomes an
''' ACException with message code "01.001.00024". The private constructor keeps the class from being
''' instantiated.
''' </summary>
Public Class ConvertObject


    Private Sub New()

    End Sub

    ''' <summary>
    ''' ConvertDecimal
    ''' </summary>
    ''' <param name="sysParams">system parameters</param>
    ''' <param name="obj">object</param>
    ''' <returns>decimal</returns>
    Public Shared Function ConvertDecimal(ByVal sysParams() As String, ByVal obj As Object) As Decimal
        Try
            If obj Is Nothing Then
                Return Decimal.Zero
            End If
            ' A value Convert cannot handle, such as "abc" or DBNull.Value, throws here and is
            ' rethrown by the Catch below.
            Return Convert.ToDecimal(obj)
        Catch ee As Exception
            ' Passes sysParams, the fixed code and the caught exception to ACException, so every
            ' conversion failure surfaces as the same code.
            Throw New ACException(sysParams, "01.001.00024", ee)
        End Try
    End Function

    ''' <summary>
    ''' ConvertInt
    ''' </summary>
    ''' <param name="sysParams">system parameters</param>
    ''' <param name="obj">object</param>
    ''' <returns>integer</returns>
    Public Shared Function ConvertInt(ByVal sysParams() As String, ByVal obj As Object) As Integer
        Try
            ' Returns 0 when obj is Nothing, or when obj's own Equals reports it equal to Nothing.
            ' OrElse keeps Equals from being called on Nothing.
            If obj Is Nothing OrElse obj.Equals(Nothing) Then
                Return 0
            End If
            Return Convert.ToInt32(obj)
        Catch ee As Exception
            Throw New ACException(sysParams, "01.001.00024", ee)
        End Try
    End Function


    ''' <summary>
    ''' ConvertDateTime
    ''' </summary>
    ''' <param name="sysParams">system parameters</param>
    ''' <param name="obj">object</param>
    ''' <returns>datetime</returns>
    Public Shared Function ConvertDateTime(ByVal sysParams() As String, ByVal obj As Object) As DateTime
        Try
            If obj Is Nothing OrElse obj.Equals(Nothing) Then
                ' Nothing maps to the default DateTime value, DateTime.MinValue, rather than
                ' throwing.
                Return New DateTime()
            End If
            Return Convert.ToDateTime(obj)
        Catch ee As Exception
            Throw New ACException(sysParams, "01.001.00024", ee)
        End Try
    End Function

End Class
