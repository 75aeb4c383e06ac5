Imports System.Data
Imports CalmeTec

Public Class DbTests
    ''' <summary>The MariaDB test database on this machine; the password goes in encrypted.</summary>
    Private Shared Function Db(Optional ByVal port As String = "3306") As MySQLConnection
        ' Each call writes a fresh settings file, and the password goes only through DBPasswordC,
        ' so the decryption path is used.
        Dim f As String = Settings(NewDir(), "DBSettings", "<DBServer>127.0.0.1</DBServer><Port>" & port & "</Port><DBName>calmetec_test</DBName><DBUser>calmetec</DBUser><DBPasswordC>" & Crypto.Encrypt("calmetec") & "</DBPasswordC>")
        Return New MySQLConnection(f)
    End Function

    <Fact>
    Sub MySQLConnection_against_MariaDB()
        Dim cn As MySQLConnection = Db()
        Assert.Equal(0, cn.ExecuteSQL("DROP TABLE IF EXISTS soci"))
        Assert.Equal(0, cn.ExecuteSQL("CREATE TABLE soci (iId INT AUTO_INCREMENT PRIMARY KEY, Nome VARCHAR(40), Eta INT)"))
        ' InsertSQL returns the new auto-increment id: 1 for the first row and 2 for the second.
        Assert.Equal(1, cn.InsertSQL("INSERT INTO soci (Nome, Eta) VALUES ('Anna', 30)"))
        Assert.Equal(2, cn.InsertSQL("INSERT INTO soci (Nome, Eta) VALUES ('Bruno', 25)"))
        Assert.Equal(2, cn.ExecuteScalar("SELECT COUNT(*) FROM soci"))
        Assert.Equal("Bruno", cn.ExecuteString("SELECT Nome FROM soci WHERE iId = 2"))
        ' A query that returns no row gives an empty string, not an error.
        Assert.Equal("", cn.ExecuteString("SELECT Nome FROM soci WHERE iId = 99"))

        Dim ds As DataSet = cn.GetDS("SELECT * FROM soci ORDER BY iId")
        Assert.Equal({"Anna", "Bruno"}, ds.Tables(0).Rows.Cast(Of DataRow)().Select(Function(r) r("Nome")))
        ' The table is renamed to match the name passed to InsertDS.
        ds.Tables(0).TableName = "soci"
        ds.Tables(0).Rows.Add(DBNull.Value, "Carla", 41)
        ds.Tables(0).Rows(0)("Eta") = 31
        ' One call saves both the added row and the modified row. Returning 0 means success, and
        ' the added row gets id 3.
        Assert.Equal(0, cn.InsertDS(ds, "soci", "1 = 0"))
        Assert.Equal("31", cn.ExecuteString("SELECT Eta FROM soci WHERE Nome = 'Anna'"))
        Assert.Equal(3, cn.ExecuteScalar("SELECT MAX(iId) FROM soci WHERE Nome = 'Carla'"))
    End Sub

    <Fact>
    Sub errors_come_back_as_codes()
        Dim cn As MySQLConnection = Db()
        ' Failures come back as negative codes from ExecuteSQL and ExecuteScalar, as "" from
        ' ExecuteString and as a positive code from InsertDS.
        Assert.True(cn.ExecuteSQL("SELEC niente") < 0)
        Assert.True(cn.ExecuteScalar("SELECT * FROM tabella_assente") < 0)
        Assert.Equal("", cn.ExecuteString("SELECT * FROM tabella_assente"))
        Assert.True(cn.InsertDS(New DataSet, "tabella_assente", "1 = 0") > 0)
        ' The Port setting reaches the connection: nothing listens on port 1.
        Assert.Equal(1, Db().ExecuteScalar("SELECT 1"))
        Assert.True(Db("1").ExecuteScalar("SELECT 1") < 0)
    End Sub
End Class
