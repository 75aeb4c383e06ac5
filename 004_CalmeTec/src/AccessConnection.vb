Imports System.Data.Common
Imports System.Data.OleDb

''' <summary>
''' Hands out OleDb connections to a Jet database file and wraps queries, scalar reads and inserts
''' around them. The path and password are read from settings on first use, and every public call
''' opens its own new connection.
''' </summary>
Public Class AccessConnection
    Private m_DBPath As String
    Public Property DBPath() As String
        Get
            DBPath = m_DBPath
        End Get
        Set(ByVal value As String)
            m_DBPath = value
        End Set
    End Property
    Private m_DBPassword As String = ""
    Public Property DBPassword() As String
        Get
            DBPassword = m_DBPassword
        End Get
        Set(ByVal value As String)
            m_DBPassword = value
        End Set
    End Property
    ''' <summary>
    ''' The encrypted DBPasswordC, when not blank, overrides the plain DBPassword. If decrypting it
    ''' throws, the error is swallowed and the plain value stays.
    ''' </summary>
    Private Sub LoadDBSettings()
        DBPath = XMLSettings.GetXMLTagValue("DBPath", "DBSettings", "")
        DBPassword = XMLSettings.GetXMLTagValue("DBPassword", "DBSettings", "")
        Try
            Dim CriptedPwd As String = XMLSettings.GetXMLTagValue("DBPasswordC", "DBSettings", "")
            If CriptedPwd.Trim <> "" Then
                DBPassword = Crypto.Decrypt(CriptedPwd)
            End If
        Catch ex As Exception
            ' niente
        End Try

        ' A path containing "/" is taken as relative to the assembly's folder, and a trailing BIN
        ' folder is dropped. For example, codebase C:\APP\BIN\X.DLL with DBPath data/db.mdb gives
        ' C:\APP\data\db.mdb. The folder part is upper-cased.
        If InStr(DBPath, "/") > 0 Then
            '  path relat
            Dim PercPath As String = Replace(Replace(UCase(System.Reflection.Assembly.GetAssembly(System.Type.GetType(ToString())).CodeBase), UCase("File:///"), ""), "/", "\")
            ' nome del file eseguibile
            PercPath = Replace(PercPath, System.IO.Path.GetFileName(PercPath), "")
            ' Cutting the last four characters removes "BIN\" and keeps the backslash before it,
            ' so the relative path can be appended directly.
            If PercPath.EndsWith("\BIN\") Then PercPath = PercPath.Substring(0, PercPath.Length - 4)
            'peso dentro adesso path della procedura
            DBPath = PercPath & DBPath.Replace("/", "\")
        End If
    End Sub

    Public Function GetConn() As DbConnection

        Dim cn As New OleDbConnection
        ' Settings are loaded only while DBPath is empty. Setting DBPath first skips the settings
        ' read entirely, including the password.
        If DBPath = "" Then LoadDBSettings()
        If DBPassword = "" Then
            cn.ConnectionString = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & DBPath & ""
        Else
            cn.ConnectionString = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & DBPath & ";Jet OLEDB:Database Password=" & DBPassword
        End If

        ' The connection comes back already open. Callers own it and must close it.
        cn.Open()
        GetConn = cn
    End Function

    Public Function GetDS(ByVal StrSQL As String) As DataSet

        Dim cmdData As New OleDbCommand
        Dim da As New OleDbDataAdapter
        Dim ds As New DataSet

        cmdData.Connection = GetConn()
        cmdData.CommandText = StrSQL
        ' A timeout of zero means the command waits with no limit.
        cmdData.CommandTimeout = 0
        da.SelectCommand = cmdData
        Try
            da.Fill(ds)
            GetDS = ds
        Finally
            ' The connection is closed even when Fill throws, but the exception still propagates.
            ' A failure inside GetConn happens before the Try, so nothing is closed there.
            cmdData.Connection.Close()
        End Try
    End Function
    ''' <summary>
    ''' Returns 0 on success unless GetNumericValue is True, in which case it returns the first
    ''' column of the first row as Integer. Errors return a negative code instead of throwing.
    ''' </summary>
    Public Function ExecuteSQL(ByVal StrSQL As String, Optional ByVal GetNumericValue As Boolean = False) As Integer

        Dim cmdData As New OleDbCommand

        Try
            cmdData.Connection = GetConn()
            cmdData.CommandText = StrSQL
            ExecuteSQL = CInt(cmdData.ExecuteScalar())
            cmdData.Connection.Close()
            If GetNumericValue = False Then ExecuteSQL = 0
        Catch ex As Exception
            ' Positive error numbers are negated, e.g. 5 becomes -5, so failures read as negative
            ' results.
            ExecuteSQL = CInt(IIf(Err.Number > 0, -1 * Err.Number, Err.Number))
            If cmdData.Connection IsNot Nothing Then cmdData.Connection.Close()
        End Try
    End Function
    Public Function ExecuteScalar(ByVal StrSQL As String) As Integer

        Dim cmdData As New OleDbCommand

        Try
            cmdData.Connection = GetConn()
            cmdData.CommandText = StrSQL
            ExecuteScalar = CInt(cmdData.ExecuteScalar())
            cmdData.Connection.Close()
        Catch ex As Exception
            ExecuteScalar = CInt(IIf(Err.Number > 0, Err.Number * -1, Err.Number))
            If cmdData.Connection IsNot Nothing Then cmdData.Connection.Close()
        End Try
    End Function

    ''' <summary>
    ''' Runs the statement and then returns Max(IDName) from TableName as the new key, read on a
    ''' second connection. The affected-row count from the first step is overwritten.
    ''' </summary>
    Public Function InsertSQL(ByVal StrSQL As String, ByVal TableName As String, ByVal IDName As String) As Integer

        Dim cmdData As New OleDbCommand
        Dim StrWork As String = ""

        InsertSQL = 0

        Try
            cmdData.Connection = GetConn()
            cmdData.CommandText = StrSQL
            InsertSQL = cmdData.ExecuteNonQuery()
            cmdData.Connection.Close()

            StrWork = "Select max(" & IDName & ") from " & TableName
            ' ExecuteScalar catches its own errors, so a failing Max query returns a negative code
            ' here rather than reaching this Catch.
            InsertSQL = ExecuteScalar(StrWork)

        Catch ex As Exception
            InsertSQL = CInt(IIf(Err.Number > 0, -1 * Err.Number, Err.Number))
            If cmdData.Connection IsNot Nothing Then cmdData.Connection.Close()
        End Try
    End Function
    ''' <summary>
    ''' Pushes the rows of ds's TableName table back to the database with an INSERT built by the
    ''' command builder. Returns 0 on success and the positive Err.Number on failure.
    ''' </summary>
    Public Function InsertDS(ByVal ds As DataSet, ByVal TableName As String, ByVal FieldsZero As String) As Long
        Dim cmdData As New OleDbCommand
        Dim da As New OleDbDataAdapter

        Dim cb As New OleDbCommandBuilder(da)

        Try
            cmdData.Connection = GetConn()
            ' The select only gives the command builder the table schema. FieldsZero is appended
            ' verbatim as the WHERE condition.
            cmdData.CommandText = "Select * from " & TableName & " where " & FieldsZero
            da.SelectCommand = cmdData
            da.InsertCommand = cb.GetInsertCommand
            da.Update(ds, TableName)

        Catch ex As Exception
            InsertDS = Err.Number
        Finally
            If cmdData.Connection IsNot Nothing Then cmdData.Connection.Close()
        End Try
    End Function
End Class
