' Wraps MySQL access in a set of helpers that each complete one database call. Connection settings
' come from properties set by the caller or from the DBSettings section of an ApplicationSettings
' XML file, which LoadDBSettings reads once. GetConn builds a connection string from those
' settings and returns a newly opened connection on every call. GetDS, ExecuteString, ExecuteSQL,
' ExecuteScalar, InsertDS and InsertSQL each get their own connection from GetConn, run one
' statement and close it. Most of them turn a failed statement into a return value, while GetDS
' closes its connection and rethrows.
Imports MySql.Data.MySqlClient
Imports System.Xml
Public Class MySQLConnection
    Dim clLog As Log
    Private m_DBName As String = ""
    Public Property DBName() As String
        Get
            DBName = m_DBName
        End Get
        Set(ByVal Value As String)
            m_DBName = Value
        End Set
    End Property
    Private m_Port As String = ""
    Public Property Port() As String
        Get
            Port = m_Port
        End Get
        Set(ByVal Value As String)
            m_Port = Value
        End Set
    End Property
    Private m_Username As String = ""
    Public Property Username() As String
        Get
            Username = m_Username
        End Get
        Set(ByVal Value As String)
            m_Username = Value
        End Set
    End Property
    Private m_Password As String = ""
    Public Property Password() As String
        Get
            Password = m_Password
        End Get
        Set(ByVal Value As String)
            m_Password = Value
        End Set
    End Property
    Private m_DBServer As String = ""
    Public Property DBServer() As String
        Get
            DBServer = m_DBServer
        End Get
        Set(ByVal Value As String)
            m_DBServer = Value
        End Set
    End Property
    Public Conn As New MySql.Data.MySqlClient.MySqlConnection
    Public Sub New(Optional ByVal SettingsFile As String = "")
        If SettingsFile <> "" Then LoadDBSettings(SettingsFile)
        clLog = New Log("")
    End Sub
    Public Function LoadDBSettings(Optional ByVal SettingsFile As String = "") As Boolean
        Dim Strpath As String
        Dim xmlFile As IO.FileInfo
        Dim OK As Boolean = False
        ' Settings count as loaded once both DBName and DBServer are non-blank. After the first
        ' read, or after a caller sets both properties, later calls return True without opening
        ' any file, and a SettingsFile passed then is ignored.
        If Me.DBName.Trim <> "" And Me.DBServer.Trim <> "" Then Return True
        If SettingsFile = "" Then
            Strpath = Replace(UCase(Reflection.Assembly.GetAssembly([Type].GetType(ToString())).CodeBase), UCase("File:///"), "")
            Strpath = Replace(Strpath, "/", "\")
            Strpath = Replace(Strpath, System.IO.Path.GetFileName(Strpath), "")
            xmlFile = New IO.FileInfo(Strpath + "ApplicationSettings.xml")
        Else
            xmlFile = New IO.FileInfo(SettingsFile)
        End If
        Dim Doc As New XmlDocument
        ' A missing file throws here, and a file without ApplicationSettings/DBSettings elements
        ' throws in the loop header, so the function never returns False. True is its only return
        ' value.
        Doc.Load(xmlFile.FullName)
        Dim node As XmlNode
        Dim pwdCrypt As String
        For Each node In Doc.Item("ApplicationSettings").Item("DBSettings")
            ' Element names match case-insensitively, and unknown elements are skipped. When both
            ' DBPASSWORD and DBPASSWORDC appear, the later element wins, except that a blank
            ' DBPASSWORDC leaves Password unchanged.
            Select Case UCase(node.Name)
                Case "DBSERVER"
                    Me.DBServer = node.InnerText
                Case "DBNAME"
                    Me.DBName = node.InnerText
                Case "PORT"
                    Me.Port = node.InnerText
                Case "DBUSER"
                    Me.Username = node.InnerText
                Case "DBPASSWORD"
                    Me.Password = node.InnerText
                Case "DBPASSWORDC"
                    pwdCrypt = node.InnerText
                    If pwdCrypt.Trim <> "" Then Me.Password = Crypto.Decrypt(pwdCrypt)
            End Select
        Next
        OK = True
        Doc = Nothing
        xmlFile = Nothing
        Return OK
    End Function

    Public Overridable Function GetConn() As MySql.Data.MySqlClient.MySqlConnection
        Dim StrConex As String

        If LoadDBSettings("") = False Then
            Return Nothing
        End If

        ' For example, server db1, database app, user u, password p and port 3307 give
        ' Server=db1;Database=app;Uid=u;Pwd=p;Charset=utf8;Pooling=false;Port=3307;. Pooling=false
        ' makes Close end the session instead of returning it to a pool.
        StrConex = "Server=" + DBServer + ";Database=" + DBName + _
                   ";Uid=" + Username + ";Pwd=" + Password + _
                   ";Charset=utf8;Pooling=false;"
        If Port.Trim <> "" Then StrConex = StrConex & "Port=" & Port & ";"

        Conn = New MySql.Data.MySqlClient.MySqlConnection(StrConex)
        Conn.ConnectionString = StrConex
        Conn.Open()

        ' The opened connection belongs to the caller, who must close it. The Conn field is
        ' cleared so this object keeps no reference to it.
        GetConn = Conn

        Conn = Nothing
    End Function

    Public Function GetDS(ByVal StrSQL As String) As DataSet
        Dim cmd As New MySqlCommand
        Dim dsDS As New DataSet
        Dim da As New MySqlDataAdapter

        cmd.Connection = GetConn()
        cmd.CommandText = StrSQL
        da.SelectCommand = cmd
        Try
            da.Fill(dsDS)
        Catch
            ' On a failed query the connection is closed before the exception is rethrown
            ' unchanged. A failure inside GetConn happens before this Try and reaches the caller
            ' directly.
            cmd.Connection.Close()
            Throw
        End Try

        GetDS = dsDS

        ' Cleanup errors are swallowed so the filled DataSet is still returned.
        Try
            da.Dispose()
            cmd.Connection.Close()
            Conn.Close()
            Conn.Dispose()
        Catch ex As Exception
        End Try
        dsDS = Nothing
    End Function

    Public Function ExecuteString(ByVal StrSQL As String) As String
        Dim cmd As New MySqlCommand
        Dim dsDS As New DataSet
        Dim da As New MySqlDataAdapter


        cmd.Connection = GetConn()
        cmd.CommandText = StrSQL
        da.SelectCommand = cmd
        Try
            da.Fill(dsDS)

            ' The result is the first column of the first row of the first result set. No rows, or
            ' any error during the read, gives an empty string, but a GetConn failure escapes
            ' because it comes before the Try.
            If dsDS.Tables(0).Rows.Count > 0 Then
                ExecuteString = dsDS.Tables(0).Rows(0).Item(0)
            Else
                ExecuteString = ""
            End If
            Try
                cmd.Connection.Close()
                Conn.Close()
                Conn.Dispose()
            Catch ex As Exception
            End Try
        Catch ex As Exception
            ExecuteString = ""
            cmd.Connection.Close()
        End Try

        dsDS = Nothing
    End Function

    Public Function ExecuteSQL(ByVal StrSQL As String) As Integer
        Dim cmd As New MySqlCommand
        Try
            cmd.Connection = GetConn()
            cmd.CommandText = StrSQL
            ExecuteSQL = cmd.ExecuteNonQuery

            cmd.Connection.Close()
            ' Success is reported as 0, whatever number of rows ExecuteNonQuery touched.
            ExecuteSQL = 0
            Try
                cmd.Connection.Close()
                Conn.Close()
                Conn.Dispose()
            Catch ex As Exception
            End Try
        Catch ex As Exception
            ' Failure returns Err.Number made non-positive: 5 becomes -5, and a negative code
            ' passes through unchanged.
            ExecuteSQL = IIf(Err.Number > 0, -1 * Err.Number, Err.Number)
            If cmd.Connection IsNot Nothing Then cmd.Connection.Close()
        End Try
    End Function
    Public Function ExecuteScalar(ByVal StrSQL As String) As Integer
        Dim cmd As New MySqlCommand
        Try
            cmd.Connection = GetConn()
            cmd.CommandText = StrSQL
            ' An empty result converts to 0, the same as a real zero. A result that cannot convert
            ' to Integer is caught below as an error.
            ExecuteScalar = cmd.ExecuteScalar
            Try
                cmd.Connection.Close()
                Conn.Close()
                Conn.Dispose()
            Catch ex As Exception
            End Try
        Catch ex As Exception
            ExecuteScalar = IIf(Err.Number > 0, Err.Number * -1, Err.Number)
            If cmd.Connection IsNot Nothing Then cmd.Connection.Close()
        End Try
    End Function
    Public Function InsertDS(ByVal ds As DataSet, ByVal TableName As String, ByVal FieldsZero As String, Optional ByVal StrSQL As String = "") As Integer
        Dim cmd As New MySqlCommand
        Dim cmb As MySqlCommandBuilder
        Dim da As New MySqlDataAdapter


        Dim newInsert As Integer
        cmb = New MySqlCommandBuilder(da)
        Try
            cmd.Connection = GetConn()
            If StrSQL <> "" Then
                cmd.CommandText = StrSQL
            Else
                ' For example, TableName items and FieldsZero 1=0 give Select * from items where
                ' 1=0. When StrSQL is given, it replaces this query.
                cmd.CommandText = "Select * from " & TableName & " where " & FieldsZero
            End If
            da.SelectCommand = cmd
            ' The command builder derives INSERT and UPDATE statements from the select's columns.
            ' Update then writes the rows of ds's TableName table through them.
            da.InsertCommand = cmb.GetInsertCommand()
            da.UpdateCommand = cmb.GetUpdateCommand()
            da.Update(ds, TableName)
            Try
                cmd.Connection.Close()
                Conn.Close()
                Conn.Dispose()
            Catch ex As Exception
            End Try
        Catch ex As Exception
            ' Unlike the other helpers, this one returns the error number without negating it, and
            ' success leaves the default 0.
            newInsert = Err.Number
            If cmd.Connection IsNot Nothing Then cmd.Connection.Close()
        End Try
        InsertDS = newInsert
    End Function

    Public Function InsertSQL(ByVal StrSQL As String) As Integer
        Dim cmd As New MySqlCommand

        Try
            cmd.Connection = GetConn()
            cmd.CommandText = StrSQL
            cmd.ExecuteNonQuery()
            ' LAST_INSERT_ID is tracked per connection. It must run on the same connection right
            ' after the insert to return that insert's generated key.
            cmd.CommandText = "(SELECT LAST_INSERT_ID())"
            InsertSQL = cmd.ExecuteScalar
            Try
                cmd.Connection.Close()
                Conn.Close()
                Conn.Dispose()
            Catch ex As Exception
            End Try
        Catch ex As Exception
            InsertSQL = IIf(Err.Number > 0, -1 * Err.Number, Err.Number)
            ' The log entry carries both the error message and the failing SQL.
            clLog.WriteLog("SqlServerConnection.InsertSQL", "", ex.Message & vbCrLf & StrSQL & vbCrLf)
            If cmd.Connection IsNot Nothing Then cmd.Connection.Close()
        End Try
    End Function

End Class
