Imports System.Configuration
Imports System.Data.SqlClient
Imports System.IO

Namespace eTollETCapiService
Public Module Constants

    ''' <summary>
    ''' Read once when the module is first used. A missing key gives an empty string, so log files
    ''' then land in the process's working directory. The value is joined straight onto file names,
    ''' so it must end with a path separator.
    ''' </summary>
    Public ReadOnly LocalBasePath As String = GetConfigData("LocalBasePath")
    ''' <summary>
    ''' Like LocalBasePath, this is joined directly onto file names, so it needs a trailing
    ''' separator.
    ''' </summary>
    Public ReadOnly ConfigFile As String = GetConfigData("ConfigFile")

    ''' <summary>
    ''' Returns an empty string rather than Nothing when the key is absent, so callers can
    ''' concatenate the result without null checks.
    ''' </summary>
    Public Function GetConfigData(key As String) As String
        Return If(ConfigurationManager.AppSettings(key), "")
    End Function

    Public Function ToDatetime(value As Object) As String
        ' A Nothing value converts to DateTime.MinValue instead of failing. Text that cannot be
        ' parsed throws. The output keeps whole seconds only, with no fraction or offset.
        Return Convert.ToDateTime(value).ToString("yyyy-MM-ddTHH:mm:ss")
    End Function

    Public Sub WriteLogFile(text As String)
        Try
            ' Locking on the module's type makes concurrent request threads append to the log one
            ' at a time. The file name changes daily because it is built from the local clock.
            SyncLock GetType(Constants)
                File.AppendAllText(LocalBasePath & "Log_" & DateTime.Now.ToString("yyyyMMdd") & ".txt",
                                   DateTime.Now.ToString("HH:mm:ss.fff") & " " & text & Environment.NewLine)
            End SyncLock
        Catch
        End Try
    End Sub

    Public Class DAL
        ''' <summary>
        ''' Each call opens its own connection from the "eToll" connection string and runs the named
        ''' stored procedure. The delegate runs while the connection is open. Using disposes the
        ''' command and connection even if the delegate throws, so the delegate must finish reading
        ''' before it returns.
        ''' </summary>
        Private Shared Function RunCommand(Of T)(procedure As String, timeout As Integer, params As SqlParameter(), run As Func(Of SqlCommand, T)) As T
            Using cn As New SqlConnection(ConfigurationManager.ConnectionStrings("eToll").ConnectionString),
                  cmd As New SqlCommand(procedure, cn)
                cmd.CommandType = CommandType.StoredProcedure
                cmd.CommandTimeout = timeout
                ' A ParamArray called with no arguments passes an empty array, so this check only
                ' matters when a caller passes Nothing explicitly.
                If params IsNot Nothing Then cmd.Parameters.AddRange(params)
                cn.Open()
                Return run(cmd)
            End Using
        End Function

        Public Shared Function QuerySQL(procedure As String, timeout As Integer, ParamArray params As SqlParameter()) As DataSet
            Return RunCommand(procedure, timeout, params,
                              Function(cmd)
                                  Dim ds As New DataSet()
                                  Using adapter As New SqlDataAdapter(cmd)
                                      ' Each result set the procedure returns becomes its own
                                      ' table in the DataSet, in order.
                                      adapter.Fill(ds)
                                  End Using
                                  Return ds
                              End Function)
        End Function

        Public Shared Function ExecuteSQL(procedure As String, timeout As Integer, ParamArray params As SqlParameter()) As Integer
            ' Returns the affected row count that ExecuteNonQuery reports.
            Return RunCommand(procedure, timeout, params, Function(cmd) cmd.ExecuteNonQuery())
        End Function

        Public Shared Function QueryScalarSQL(procedure As String, timeout As Integer, ParamArray params As SqlParameter()) As String
            ' ExecuteScalar reads the first column of the first row. Convert.ToString turns both
            ' "no rows" (Nothing) and a SQL NULL (DBNull) into an empty string.
            Return RunCommand(procedure, timeout, params, Function(cmd) Convert.ToString(cmd.ExecuteScalar()))
        End Function

        Public Shared Function GetSqlParam(name As String, type As SqlDbType, size As Integer, value As Object) As SqlParameter
            Dim param As SqlParameter = GetSqlParam(name, type, value)
            ' The size is set after the shared overload builds the parameter, for variable-length
            ' types.
            param.Size = size
            Return param
        End Function

        Public Shared Function GetSqlParam(name As String, type As SqlDbType, value As Object) As SqlParameter
            ' Nothing is mapped to DBNull because a parameter whose Value is Nothing is not sent
            ' to the procedure at all.
            Return New SqlParameter(name, type) With {.Value = If(value, DBNull.Value)}
        End Function
    End Class

End Module
End Namespace
