Imports System.Data.SQLite
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Web
Imports Xunit

Public Class SqliteTests
    Implements IDisposable

    ''' <summary>
    ''' Path.GetTempFileName creates an empty file, and xUnit builds a new instance of this class
    ''' for each test, so every test works on a database of its own.
    ''' </summary>
    Private ReadOnly dbFile As String = Path.GetTempFileName()
    Private ReadOnly conn As SQLiteConnection
    Private ReadOnly db As New sqlite

    Public Sub New()
        ' Encrypted as CreateConnection's database is, on a file of the test's own.
        conn = New SQLiteConnection("Data Source=" & dbFile & ";Version=3;")
        ' SetPassword before Open makes the connection encrypt the file with the key "test"; the
        ' first test checks that the file header is not the plain SQLite one.
        conn.SetPassword("test")
        conn.Open()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The connection is disposed before the file is deleted, so the delete does not meet a
        ' file still held open.
        conn.Dispose()
        File.Delete(dbFile)
    End Sub

    Private Function Column(dt As DataTable) As String()
        ' Takes the first column of every row as a string; CStr throws on DBNull, so this only
        ' suits columns with no nulls.
        Return dt.Rows.Cast(Of DataRow).Select(Function(r) CStr(r(0))).ToArray()
    End Function

    <Fact>
    Public Sub CreateTable_LaysOutTheTablesAndKeepsTheirRows()
        db.CreateTable(conn)
        db.InsertData("INSERT INTO activeProducts (productID) VALUES ('p1')", conn)
        ' A second CreateTable must neither fail nor drop the row inserted after the first call.
        db.CreateTable(conn)

        Assert.Equal({"activeProducts", "userLogins", "userProfile"},
                     Column(db.SelectData("SELECT name FROM sqlite_master WHERE type = 'table' ORDER BY name", conn)))
        Dim product = db.SelectData("SELECT productID, isExpired, isBlocked FROM activeProducts", conn).Rows.Cast(Of DataRow).Single()
        ' A row inserted with only productID is expected to read back isExpired and isBlocked as 0
        ' of type Long.
        Assert.Equal({"p1", 0L, 0L}, product.ItemArray)
        Assert.NotEqual("SQLite format 3", Encoding.ASCII.GetString(File.ReadAllBytes(dbFile), 0, 15))
    End Sub

    <Fact>
    Public Sub InsertData_KeepsThePassedConnection_AndSelectDataReadsTheRowsBack()
        db.CreateTable(conn)
        Assert.Equal(2, db.InsertData("INSERT INTO userLogins (userID) VALUES ('u1'), ('u2')", conn))
        ' This call passes no connection, yet u3 is read back through conn below, so InsertData is
        ' expected to reuse the connection passed to it earlier.
        Assert.Equal(1, db.InsertData("INSERT INTO userLogins (userID) VALUES ('u3')"))
        ' WHERE 0 matches no rows, so nothing is inserted and the count is 0.
        Assert.Equal(0, db.InsertData("INSERT INTO userLogins SELECT * FROM userLogins WHERE 0"))
        ' A failing statement yields -1 rather than an exception.
        Assert.Equal(-1, db.InsertData("INSERT INTO noSuchTable VALUES (1)"))

        Assert.Equal({"u1", "u2", "u3"}, Column(db.SelectData("SELECT userID FROM userLogins ORDER BY userID", conn)))
        Assert.Null(db.SelectData("SELECT * FROM noSuchTable", conn))
        Assert.Null(db.SelectData("SELECT * FROM userLogins"))
    End Sub

    <Fact>
    Public Sub dtToJson_And_dtToDictionary_KeyEachRowByColumn()
        db.CreateTable(conn)
        db.InsertData("INSERT INTO userProfile (userID, userName) VALUES ('u1', 'Ann'), ('u2', 'Bo')", conn)
        Dim dt = db.SelectData("SELECT userID, userName, userPin FROM userProfile ORDER BY userID", conn)

        ' Each row becomes an object keyed by column name, and DBNull becomes JSON null.
        Assert.Equal("[{""userID"":""u1"",""userName"":""Ann"",""userPin"":null},{""userID"":""u2"",""userName"":""Bo"",""userPin"":null}]",
                     db.dtToJson(dt))
        Dim rows = db.dtToDictionary(dt)
        Assert.Equal({"u1", "u2"}, rows.Select(Function(r) CStr(r("userID"))))
        Assert.Equal("Bo", rows(1)("userName"))
        ' dtToDictionary keeps DBNull.Value as it is rather than turning it into Nothing.
        Assert.Equal(DBNull.Value, rows(1)("userPin"))
        Assert.Null(db.dtToDictionary(Nothing))
    End Sub

    <Fact>
    Public Async Function set_get_data_PostsTheFormWithTheDeviceId_AndReturnsTheReply() As Task
        ' Port 0 lets the system pick a free port; the listener is stopped so that HttpListener
        ' can take that port.
        Dim free As New TcpListener(IPAddress.Loopback, 0)
        free.Start()
        Dim url = "http://127.0.0.1:" & CType(free.LocalEndpoint, IPEndPoint).Port & "/"
        free.Stop()
        Using listener As New HttpListener
            listener.Prefixes.Add(url)
            listener.Start()
            ' The request is started before GetContextAsync, and the reply is awaited only after
            ' the Using block has written and closed the response.
            Dim reply = db.set_get_data(New Uri(url & "api"), New Dictionary(Of String, String) From {{"ssj_user", "u1"}})
            Dim context = Await listener.GetContextAsync()
            Dim form = HttpUtility.ParseQueryString(New StreamReader(context.Request.InputStream).ReadToEnd())
            Using writer As New StreamWriter(context.Response.OutputStream)
                writer.Write("accepted")
            End Using

            Assert.Equal("accepted", Await reply)
            Assert.Equal("POST", context.Request.HttpMethod)
            Assert.Equal("u1", form("ssj_user"))
            ' set_get_data adds ssj_soft_type and a Guid-formatted ssj_macID beside the caller's
            ' pairs.
            Assert.Equal("SUB-VSPP", form("ssj_soft_type"))
            Assert.True(Guid.TryParse(form("ssj_macID"), Nothing))

            reply = db.set_get_data(New Uri(url & "api"), New Dictionary(Of String, String))
            context = Await listener.GetContextAsync()
            ' A 500 status makes set_get_data return Nothing.
            context.Response.StatusCode = 500
            context.Response.Close()
            Assert.Null(Await reply)
        End Using
        ' Once the listener is disposed, nothing answers on the port, and the failed request also
        ' yields Nothing.
        Assert.Null(Await db.set_get_data(New Uri(url & "api"), New Dictionary(Of String, String)))
    End Function
End Class
