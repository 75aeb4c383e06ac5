' Gives SQL Server access through single-call helpers. Settings come from the ApplicationSettings
' XML file or, when Company is set, from cRegStg keyed by Company and Product. GetConn resolves
' the settings, opens a new connection and also stores it in the shared Conn field, which every
' instance sees. GetDS is the only helper that reuses Conn while it is open, and it leaves its
' connection open afterwards. The other helpers open their own connection through GetConn and
' close it, which leaves Conn closed for the next GetDS.
Imports System.Data.SqlClient
Imports System.Xml
Imports CalmeTec.NetRegStg
Public Class SqlServerConnection
    Inherits System.MarshalByRefObject
    Private clLog As Log
    Private m_DBServerName As String
    Public Property DBServerName() As String
        Get
            DBServerName = m_DBServerName
        End Get
        Set(ByVal Value As String)
            m_DBServerName = Value
        End Set
    End Property
    Private m_DBName As String
    Public Property DBName() As String
        Get
            DBName = m_DBName
        End Get
        Set(ByVal Value As String)
            m_DBName = Value
        End Set
    End Property
    Private m_IntSec As String
    Public Property IntSec() As String
        Get
            IntSec = m_IntSec
        End Get
        Set(ByVal Value As String)
            m_IntSec = Value
        End Set
    End Property
    Private m_DBUser As String
    Public Property DBUser() As String
        Get
            DBUser = m_DBUser
        End Get
        Set(ByVal Value As String)
            m_DBUser = Value
        End Set
    End Property
    Private m_DBPwd As String
    Public Property DBPwd() As String
        Get
            DBPwd = m_DBPwd
        End Get
        Set(ByVal Value As String)
            m_DBPwd = Value
        End Set
    End Property
    Private m_Company As String
    Public Property Company() As String
        Get
            Company = m_Company
        End Get
        Set(ByVal Value As String)
            m_Company = Value
        End Set
    End Property
    Private m_Product As String
    Public Property Product() As String
        Get
            Product = m_Product
        End Get
        Set(ByVal Value As String)
            m_Product = Value
        End Set
    End Property
    ''' <summary>
    ''' Shared by all instances, this holds whichever connection GetConn opened last, from any
    ''' instance, and it may already be closed.
    ''' </summary>
    Public Shared Conn As SqlConnection
    Public Sub New(Optional ByVal SettingsFile As String = "")
        If SettingsFile <> "" Then LoadDBSettings(SettingsFile)
        clLog = New Log("")
    End Sub
    Public Function LoadDBSettings(Optional ByVal SettingsFile As String = "") As Boolean
        Dim Strpath As String
        Dim xmlFile As IO.FileInfo
        Dim OK As Boolean = False
        ' There is no early return here, so each call rereads the file and overwrites the fields
        ' it finds. GetConn avoids repeated reads by checking the properties itself.
        If SettingsFile = "" Then
            Strpath = Replace(UCase(Reflection.Assembly.GetAssembly([Type].GetType(Me.ToString())).CodeBase), UCase("File:///"), "")
            Strpath = Replace(Strpath, "/", "\")
            Strpath = Replace(Strpath, System.IO.Path.GetFileName(Strpath), "")
            xmlFile = New IO.FileInfo(Strpath + "ApplicationSettings.xml")
        Else
            xmlFile = New IO.FileInfo(SettingsFile)
        End If
        Dim objXD As New XmlDocument
        objXD.Load(xmlFile.FullName)
        Dim node As XmlNode
        For Each node In objXD.Item("ApplicationSettings").Item("DBSettings")
            ' Names match case-insensitively, and unmatched elements are ignored. Only plain
            ' DBPASSWORD is read, so a DBPASSWORDC element has no effect.
            Select Case UCase(node.Name)
                Case "DBNAME"
                    Me.DBName = node.InnerText
                Case "DBSERVER"
                    Me.DBServerName = node.InnerText
                Case "DBINTEGRATEDSECURITY"
                    Me.IntSec = node.InnerText
                Case "DBUSER"
                    Me.DBUser = node.InnerText
                Case "DBPASSWORD"
                    Me.DBPwd = "" & node.InnerText
            End Select
        Next
        OK = True
        objXD = Nothing
        xmlFile = Nothing
        Return OK
    End Function

    Public Overridable Function GetConn() As SqlConnection
        Dim StrConex As String
        Dim newConn As New SqlConnection
        Dim colRows As New Collection
        Dim regKey As New cRegStg

        ' Unset string properties are Nothing, which Visual Basic compares equal to an empty
        ' string. An instance never given a Company therefore takes the XML path, and reads the
        ' file only while the server or database name is still missing.
        If Me.Company = "" Then
            If Me.DBServerName = "" Or Me.DBName = "" Then
                If LoadDBSettings("") = False Then
                    Return Nothing
                End If
            End If
        Else
            ' With a Company set, settings are reread from cRegStg on every call and override any
            ' values set earlier. A key missing from the returned Collection makes Item throw.
            colRows = regKey.GetAllRegKey(Me.Company, Me.Product)
            Me.DBServerName = colRows.Item("DBServerName")
            Me.DBName = colRows.Item("DBName")
            Me.IntSec = colRows.Item("IntegratedSecurity")
            Me.DBUser = colRows.Item("DBUser")
            Me.DBPwd = colRows.Item("DBPwd")
        End If

        ' IntSec S, in any case, selects a SQL login with user and password. Any other value,
        ' including blank, selects Windows integrated security. For example, server SRV1 and
        ' database Sales give workstation id=SRV1;...;data source=SRV1;...;initial catalog=Sales.
        If UCase(Me.IntSec) = "S" Then
            StrConex = "workstation id=" & Me.DBServerName & _
                        ";packet size=4096;user id=" & Me.DBUser & _
                        ";Password=" & Me.DBPwd & _
                        ";data source=" & Me.DBServerName & _
                        ";persist security info=False;initial catalog=" & Me.DBName
        Else
            StrConex = "workstation id=" & Me.DBServerName & _
                        ";packet size=4096;integrated security=SSPI" & _
                        ";data source=" & Me.DBServerName & _
                        ";persist security info=False;initial catalog=" & Me.DBName
        End If

        newConn.ConnectionString = StrConex
        newConn.Open()
        ' The new connection becomes the shared Conn for later GetDS calls, and it is also
        ' returned for the caller to close.
        Conn = newConn

        GetConn = newConn

        colRows = Nothing
        regKey = Nothing
        newConn = Nothing
    End Function

    Public Function GetDS(ByVal StrSQL As String) As DataSet
        Dim cmd As New SqlCommand
        Dim dsDS As New DataSet
        Dim da As New SqlDataAdapter

        'se tenho uma conexao primária disponível
        If Not Conn Is Nothing Then
            'caso a Connection esteja aberta, uso ela
            If Conn.State = ConnectionState.Open Then
                cmd.Connection = Conn
            Else    'se nao ela está aberta, crio uma nova Connection
                cmd.Connection = GetConn()
            End If
        Else    'se nao existe uma conexao primária disponível
            cmd.Connection = GetConn()
        End If
        cmd.CommandText = StrSQL
        da.SelectCommand = cmd
        ' Fill leaves an already open connection open, so GetDS closes neither a reused Conn nor
        ' one it opened through GetConn, and that connection stays in Conn for the next GetDS.
        ' Errors here propagate to the caller.
        da.Fill(dsDS)

        GetDS = dsDS

        dsDS = Nothing
    End Function

    Public Function ExecuteString(ByVal StrSQL As String) As String
        Dim cmd As New SqlCommand
        Dim dsDS As New DataSet
        Dim da As New SqlDataAdapter


        ' Each call opens a new connection, which also replaces the shared Conn, and closes it
        ' after the read.
        cmd.Connection = GetConn()
        cmd.CommandText = StrSQL
        da.SelectCommand = cmd
        Try
            da.Fill(dsDS)

            ' The result is the first column of the first row, or an empty string when there are
            ' no rows or the read fails. A GetConn failure escapes before the Try.
            If dsDS.Tables(0).Rows.Count > 0 Then
                ExecuteString = dsDS.Tables(0).Rows(0).Item(0)
            Else
                ExecuteString = ""
            End If
        Catch ex As Exception
            ExecuteString = ""
        End Try
        cmd.Connection.Close()

        dsDS = Nothing
    End Function

    Public Function ExecuteSQL(ByVal StrSQL As String) As Integer
        Dim cmd As New SqlCommand
        Try
            cmd.Connection = GetConn()
            cmd.CommandText = StrSQL
            ExecuteSQL = cmd.ExecuteNonQuery

            cmd.Connection.Close()
            ' Success always reports 0, not the affected-row count.
            ExecuteSQL = 0
        Catch ex As Exception
            ' Failure gives Err.Number made non-positive, so for example 5 becomes -5.
            ExecuteSQL = IIf(Err.Number > 0, -1 * Err.Number, Err.Number)
            If cmd.Connection IsNot Nothing Then cmd.Connection.Close()
        End Try
    End Function
    Public Function ExecuteScalar(ByVal StrSQL As String) As Integer
        Dim cmd As New SqlCommand
        Try
            cmd.Connection = GetConn()
            cmd.CommandText = StrSQL
            ' An empty result converts to 0. A failed conversion to Integer is handled as an error
            ' below.
            ExecuteScalar = cmd.ExecuteScalar
            cmd.Connection.Close()
        Catch ex As Exception
            ExecuteScalar = IIf(Err.Number > 0, Err.Number * -1, Err.Number)
            If cmd.Connection IsNot Nothing Then cmd.Connection.Close()
        End Try
    End Function
    Public Function InsertDS(ByVal ds As DataSet, ByVal TableName As String, ByVal FieldsZero As String) As Long
        Dim cmd As New SqlCommand
        Dim cmb As SqlCommandBuilder
        Dim da As New SqlDataAdapter

        Dim newInsert As Long
        cmb = New SqlCommandBuilder(da)
        Try
            cmd.Connection = GetConn()
            ' For example, TableName items and FieldsZero 1=0 give Select * from items where 1=0,
            ' which the builder uses for its column schema.
            cmd.CommandText = "Select * from " & TableName & " where " & FieldsZero
            da.SelectCommand = cmd
            da.InsertCommand = cmb.GetInsertCommand()
            da.Update(ds, TableName)
        Catch ex As Exception
            ' The error number is returned unnegated as a Long, and success leaves 0. The Finally
            ' block closes the connection on every path that opened one.
            newInsert = Err.Number
        Finally
            If cmd.Connection IsNot Nothing Then cmd.Connection.Close()
        End Try
        InsertDS = newInsert
    End Function

    Public Function InsertSQL(ByVal StrSQL As String) As Integer
        Dim cmd As New SqlCommand

        Try
            cmd.Connection = GetConn()
            ' A timeout of 0 lets the command run with no time limit.
            cmd.CommandTimeout = 0
            ' Appending SCOPE_IDENTITY to the same batch returns the identity generated by the
            ' caller's insert in that scope. That value becomes the return value after conversion
            ' to Integer.
            cmd.CommandText = StrSQL & vbCrLf & "select SCOPE_IDENTITY()"
            InsertSQL = cmd.ExecuteScalar

            cmd.Connection.Close()
        Catch ex As Exception
            InsertSQL = IIf(Err.Number > 0, -1 * Err.Number, Err.Number)
            ' The log entry records the message and the failing SQL before the connection is
            ' closed.
            clLog.WriteLog("SqlServerConnection.InsertSQL", "", ex.Message & vbCrLf & StrSQL & vbCrLf)
            If cmd.Connection IsNot Nothing Then cmd.Connection.Close()
        End Try
    End Function

End Class
