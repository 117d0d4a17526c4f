Imports System.Configuration

Namespace ToolsFun

    ''' <summary>
    ''' SQL Server helpers over System.Data.SqlClient. A connection that is handed in is opened when it
    ''' is closed and left open; without one, a connection of its own is opened and closed again.
    ''' </summary>
    Public Module MsDbFun

        ''' <summary>A new, closed connection from the connection string named ConnName (default "MsDb").</summary>
        Public Function NewConn(Optional ByVal ConnName As Object = Nothing, Optional ByVal ConnString As Object = Nothing) As SqlConnection
            If ConnString & "" = "" Then ConnString = ConfigurationManager.ConnectionStrings(IIf(ConnName & "" = "", "MsDb", ConnName & "")).ConnectionString
            Return New SqlConnection(ConnString)
        End Function

        ''' <summary>Closes the connection; the helpers here open it again when it is handed to them.</summary>
        Public Sub CloseConn(ByVal Conn As SqlConnection)
            If Conn IsNot Nothing Then Conn.Close()
        End Sub

        Public Function GetDbTable(ByVal Sql As String, Optional ByVal Params As IDataParameterCollection = Nothing, Optional ByVal Conn As SqlConnection = Nothing, Optional ByVal Trans As SqlTransaction = Nothing, Optional ByVal TimeOut As Integer = -1) As DataTable
            Return Execute(New SqlCommand(Sql), Params, Conn, Trans, TimeOut, AddressOf FillTable)
        End Function

        Public Function GetDbTable(ByVal Cmd As SqlCommand, Optional ByVal Params As IDataParameterCollection = Nothing, Optional ByVal Conn As SqlConnection = Nothing, Optional ByVal TimeOut As Integer = -1) As DataTable
            Return Execute(Cmd, Params, Conn, Nothing, TimeOut, AddressOf FillTable)
        End Function

        ''' <summary>The first cell of the first row, or Nothing for no row or a NULL.</summary>
        Public Function GetDbVal(ByVal Sql As String, Optional ByVal Params As IDataParameterCollection = Nothing, Optional ByVal Conn As SqlConnection = Nothing, Optional ByVal Trans As SqlTransaction = Nothing, Optional ByVal TimeOut As Integer = -1) As Object
            Return GetDbVal(New SqlCommand(Sql), Params, Conn, Trans, TimeOut)
        End Function

        Public Function GetDbVal(ByVal Cmd As SqlCommand, Optional ByVal Params As IDataParameterCollection = Nothing, Optional ByVal Conn As SqlConnection = Nothing, Optional ByVal Trans As SqlTransaction = Nothing, Optional ByVal TimeOut As Integer = -1) As Object
            Dim Val As Object = Execute(Cmd, Params, Conn, Trans, TimeOut, Function(c) c.ExecuteScalar())
            If IsDBNull(Val) Then Return Nothing
            Return Val
        End Function

        Private Function FillTable(ByVal Cmd As SqlCommand) As DataTable
            Dim dt As New DataTable
            Using da As New SqlDataAdapter(Cmd)
                da.Fill(dt)
            End Using
            Return dt
        End Function

        Private Function Execute(Of T)(ByVal Cmd As SqlCommand, ByVal Params As IDataParameterCollection, ByVal Conn As SqlConnection, ByVal Trans As SqlTransaction, ByVal TimeOut As Integer, ByVal Run As Func(Of SqlCommand, T)) As T
            If Conn Is Nothing AndAlso Trans IsNot Nothing Then Conn = Trans.Connection
            If Conn IsNot Nothing Then Cmd.Connection = Conn
            If Trans IsNot Nothing Then Cmd.Transaction = Trans
            If TimeOut >= 0 Then Cmd.CommandTimeout = TimeOut
            If Params IsNot Nothing Then
                ' A parameter belongs to one command only, so the command gets copies.
                For Each Param As ICloneable In Params
                    Cmd.Parameters.Add(Param.Clone())
                Next
            End If
            Dim OwnConn As Boolean = Cmd.Connection Is Nothing
            If OwnConn Then Cmd.Connection = NewConn()
            If Cmd.Connection.State = ConnectionState.Closed Then Cmd.Connection.Open()
            Try
                Return Run(Cmd)
            Finally
                If OwnConn Then CloseConn(Cmd.Connection)
            End Try
        End Function

    End Module

End Namespace
