Namespace Global.LorsaTro.Data

    Public Module DataUtility

        ''' <summary>
        ''' A string as a SQL literal: quoted, with its quotes doubled. Nothing gives ''.
        ''' </summary>
        Public Function SQLString(value As String) As String
            Return "'" & If(value, "").Replace("'", "''") & "'"
        End Function

        Public Function SQLString(value As Integer) As String
            Return SQLString(value.ToString(Globalization.CultureInfo.InvariantCulture))
        End Function

        ''' <summary>
        ''' The value, or defaultValue when it is Nothing or DBNull.
        ''' </summary>
        Public Function GetDftValueIfNull(value As Object, defaultValue As Object) As Object
            Return If(value Is Nothing OrElse TypeOf value Is DBNull, defaultValue, value)
        End Function

        Public Sub CloseReader(reader As IDataReader)
            If reader IsNot Nothing AndAlso Not reader.IsClosed Then reader.Close()
        End Sub

        ''' <summary>
        ''' Rolls back a transaction that is still pending; a failing rollback is ignored, since
        ''' it is called while another error is being handled.
        ''' </summary>
        Public Sub SafeTranRollback(tran As IDbTransaction)
            Try
                If tran IsNot Nothing AndAlso tran.Connection IsNot Nothing Then tran.Rollback()
            Catch
            End Try
        End Sub

    End Module

End Namespace
