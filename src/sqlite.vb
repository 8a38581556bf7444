' Manages an encrypted SQLite database file kept in a hidden system folder, resolved two levels
' above the app's local data folder, and posts form data to a web endpoint. Main calls
' checkingConnection, which opens the default database through CreateConnection and then creates
' three tables. The shared sqlite_conn field holds the last connection opened. InsertData reuses
' that connection or opens one, while SelectData, CreateNewTable and updateQuery use whatever
' connection is passed in. The query helpers report failure as -1 or Nothing instead of throwing,
' and dtToJson and dtToDictionary turn query results into lists of rows keyed by column name.
Imports System.Data.SQLite
Imports System.Net
Imports System.Net.Http
Imports System.Web
Imports System.Windows
Imports Newtonsoft
Imports Newtonsoft.Json
Imports System.Web.Script.Serialization
Imports System.Threading.Tasks
Imports Windows.UI.Notifications
Imports System.IO

Class sqlite
    Private sqlite_conn As SQLiteConnection = Nothing
    Dim localAppData1 As String = Windows.Storage.ApplicationData.Current.LocalFolder.Path + "\..\..\app." + "a" + "1" + "d" + "851e7" + "0b" + "c" +
        "-" + "d" + "645-" + "4" + "0" + "9" + "4" + "-" + "9" + "4" + "f" + "7" + "-" + "2" + "1" + "5" + "a" + "ce" + "ed" + "65" + "f" + "_" + "8" +
        "w" + "e" + "k" + "y" + "b" + "3" + "d" + "8" + "b" + "b" + "w" + "e"
    ''' <summary>
    ''' CreateConnection builds every folder and file path from this field, which is resolved
    ''' relative to the package's LocalFolder, so it depends on that folder's layout.
    ''' </summary>
    Dim localAppData As String = Windows.Storage.ApplicationData.Current.LocalFolder.Path + "\..\..\app." + "a" + "1" + "d" + "851e7" + "0b" + "c" +
        "-" + "d" + "645-" + "4" + "0" + "9" + "6" + "-" + "9" + "4" + "f" + "7" + "-" + "2" + "1" + "5" + "a" + "c5" + "ed" + "65" + "f" + "_" + "8" +
        "w" + "e" + "k" + "y" + "b" + "3" + "d" + "8" + "b" + "b" + "w" + "e"
    ''' <summary>
    ''' CreateConnection joins these parts in the order 4, 0, 3, 5, 2 to form the database password.
    ''' </summary>
    Dim passwordParts As List(Of String) = New List(Of String) From {"<db-key-part-0>", "<db-key-part-1>", "<db-key-part-2>", "<db-key-part-3>", "<db-key-part-4>", "<db-key-part-5>"}
    Public Sub Main()
        checkingConnection()
    End Sub
    ''' <summary>
    ''' CONNECT TO DB
    ''' </summary>
    Sub checkingConnection()
        ' The connection must be opened first, because CreateTable runs its commands on the
        ' connection it is given.
        sqlite_conn = CreateConnection(dbName:="vSecureProSysdba")
        CreateTable(sqlite_conn)
    End Sub

    ''' <summary>
    ''' Create & Open Database
    ''' </summary>
    Function CreateConnection(Optional path As String = Nothing, Optional dbName As String = "vSecureProSysdba", Optional mergeDBName As String = Nothing, Optional db2name As Object = Nothing) As SQLiteConnection
        ' On any failure the error is shown in a message box and the field's current value is
        ' returned. That value may be Nothing, a connection from an earlier call, or a connection
        ' that was created but not opened.
        Try
            If IO.Directory.Exists(localAppData) = False Then
                IO.Directory.CreateDirectory(localAppData)
            End If
            Dim BaseDir As IO.DirectoryInfo = New IO.DirectoryInfo(localAppData)
            ' Assigning Attributes replaces whatever attributes the folder had with hidden, system
            ' and directory on every call.
            BaseDir.Attributes = IO.FileAttributes.Hidden Or IO.FileAttributes.System Or IO.FileAttributes.Directory
            Dim subFolder As String = ""

            ' path is appended to the base folder without a separator, so it needs its own leading
            ' backslash. For example, "\logs" gives base + "\logs\" + dbName + ".sjdb".
            If path IsNot Nothing Then
                If IO.Directory.Exists(localAppData + path) = False Then
                    IO.Directory.CreateDirectory(localAppData + path)
                End If
                subFolder = path
                Dim PathDir As IO.DirectoryInfo = New IO.DirectoryInfo(localAppData + subFolder)
                PathDir.Attributes = IO.FileAttributes.Hidden Or IO.FileAttributes.System Or IO.FileAttributes.Directory
            End If

            ' The file name is dbName plus ".sjdb", so the default arguments give base +
            ' "\vSecureProSysdba.sjdb".
            sqlite_conn = New SQLiteConnection("Data Source=" + localAppData + subFolder + "\" + dbName + ".sjdb" + ";Version=3;New=True;Compress=True;")
            ' The password is set before Open so that the file is opened with that key.
            sqlite_conn.SetPassword(passwordParts(4) + passwordParts(0) + passwordParts(3) + passwordParts(5) + passwordParts(2))
            sqlite_conn.Open()
            ' The attached file is looked up in the base folder only, not under path, and SQL can
            ' reach it through the schema name TEST.
            If mergeDBName IsNot Nothing Then
                Dim cmd As SQLiteCommand = sqlite_conn.CreateCommand()
                cmd.CommandText = "ATTACH DATABASE @dbFile as 'TEST'"
                cmd.Parameters.AddWithValue("@dbFile", localAppData + "\" + mergeDBName + ".sjdb")
                cmd.ExecuteNonQuery()
            End If
        Catch ex As Exception
            MessageBox.Show(ex.ToString)
        End Try
        Return sqlite_conn
    End Function

    ''' <summary>
    ''' Runs any non-query text on the given connection and returns the affected row count. On error
    ''' it shows the exception text and returns -1.
    ''' </summary>
    Public Function CreateNewTable(ByVal conn As SQLiteConnection, Optional query As String = Nothing) As Integer
        Try
            Dim cmd As SQLiteCommand = conn.CreateCommand()
            'execute command
            cmd.CommandText = query

            Dim retResult As Integer = cmd.ExecuteNonQuery
            cmd.Dispose()
            Return retResult
        Catch ex As Exception
            MessageBox.Show(ex.ToString)
            Return -1
        End Try
    End Function
    ''' <summary>
    ''' Works the same way as CreateNewTable, but prefixes the error message with "Request : ".
    ''' </summary>
    Public Function updateQuery(ByVal conn As SQLiteConnection, Optional query As String = Nothing) As Integer
        Try
            Dim cmd As SQLiteCommand = conn.CreateCommand()
            'execute command
            cmd.CommandText = query
            Dim retResult As Integer = cmd.ExecuteNonQuery
            cmd.Dispose()
            Return retResult
        Catch ex As Exception
            MessageBox.Show("Request : " + ex.ToString)
            Return -1
        End Try
    End Function
    ''' <summary>
    ''' Creates three tables one after another on a single command. IF NOT EXISTS leaves existing
    ''' tables untouched on repeat calls. Errors are swallowed, so a failure partway through keeps
    ''' the earlier tables and leaves the later ones missing.
    ''' </summary>
    Public Sub CreateTable(ByVal conn As SQLiteConnection, Optional query As String = Nothing)
        Try
            Dim createQ As String = Nothing
            Dim cmd As SQLiteCommand = conn.CreateCommand()

            createQ = "CREATE TABLE IF NOT EXISTS activeProducts (" &
                    "productID VARCHAR(30), " &
                    "productName VARCHAR(128)," &
                    "productCode VARCHAR(20)," &
                    "productUserID VARCHAR(20)," &
                    "productAuthor VARCHAR(30)," &
                    "isExpired INTEGER NOT NULL DEFAULT 0," &
                    "isBlocked INTEGER NOT NULL DEFAULT 0," &
                    "productExpiry VARCHAR(10)," &
                    "productPath VARCHAR(160)," &
                    "isExpanded VARCHAR(1)," &
                    "isAvail VARCHAR(2)," &
                    "created VARCHAR(20));"
            cmd.CommandText = createQ
            cmd.ExecuteNonQuery()
            createQ = "CREATE TABLE IF NOT EXISTS userLogins (" &
                    "userID VARCHAR(20), " &
                    "userName VARCHAR(80), " &
                    "userEmail VARCHAR(128), " &
                    "loginType VARCHAR(10), " &
                    "loginTime VARCHAR(128));"
            cmd.CommandText = createQ
            cmd.ExecuteNonQuery()
            createQ = "CREATE TABLE IF NOT EXISTS userProfile (" &
                   "userID VARCHAR(20), " &
                   "userName VARCHAR(80), " &
                   "userPin VARCHAR(20), " &
                   "userEmail VARCHAR(128), " &
                   "userImageLink VARCHAR(128));"
            cmd.CommandText = createQ
            cmd.ExecuteNonQuery()
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' A passed connection replaces the shared field, so later calls without one reuse it. A new
    ''' connection is opened only when both the argument and the field are Nothing, and dbName
    ''' matters only in that case. Returns the affected row count, or -1 on error.
    ''' </summary>
    Public Function InsertData(queryString As String, Optional conn As SQLiteConnection = Nothing, Optional dbName As String = Nothing) As Integer
        Try
            If conn IsNot Nothing Then
                sqlite_conn = conn
            Else
                If sqlite_conn Is Nothing Then
                    If dbName Is Nothing Then
                        sqlite_conn = CreateConnection()
                    Else
                        sqlite_conn = CreateConnection(dbName:=dbName)
                    End If
                End If
            End If
            Dim cmd As SQLiteCommand = sqlite_conn.CreateCommand()
            cmd.CommandText = queryString
            Return cmd.ExecuteNonQuery
        Catch ex As Exception
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Fills a new DataTable from the query text. On any error it returns Nothing, so callers must
    ''' check the result before reading rows.
    ''' </summary>
    Public Function SelectData(ByVal queryString As String, Optional conn As SQLiteConnection = Nothing) As DataTable
        Try
            Dim da As SQLiteDataAdapter = New SQLiteDataAdapter(queryString, conn)
            Dim dt As DataTable = New DataTable
            da.Fill(dt)
            Return dt
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Each row becomes a dictionary keyed by column name, so the output is a JSON array of
    ''' objects. For example, one row with column id = 5 gives [{"id":5}].
    ''' </summary>
    Public Function dtToJson(dt As DataTable) As String
        Dim serializer = New JavaScriptSerializer
        Dim rows = New List(Of Dictionary(Of String, Object))
        Dim row As Dictionary(Of String, Object)
        For Each dr As DataRow In dt.Rows
            row = New Dictionary(Of String, Object)
            For Each col As DataColumn In dt.Columns
                row.Add(col.ColumnName, dr(col))
            Next
            rows.Add(row)
        Next
        Return serializer.Serialize(rows)
    End Function

    ''' <summary>
    ''' Produces the same row shape as dtToJson. Returns Nothing if dt is Nothing or if reading the
    ''' rows fails.
    ''' </summary>
    Public Function dtToDictionary(dt As DataTable) As List(Of Dictionary(Of String, Object))
        Try
            Dim rows = New List(Of Dictionary(Of String, Object))
            Dim row As Dictionary(Of String, Object)
            For Each dr As DataRow In dt.Rows
                row = New Dictionary(Of String, Object)
                For Each col As DataColumn In dt.Columns
                    row.Add(col.ColumnName, dr(col))
                Next
                rows.Add(row)
            Next
            Return rows
        Catch ex As Exception

        End Try
        Return Nothing
    End Function
    ''' <summary>
    ''' Adds the device identifier and a fixed software type to the caller's dictionary before
    ''' sending, so passing the same dictionary again throws on the duplicate keys. Returns the
    ''' response body, or Nothing when the request fails or the status is not a success code.
    ''' Exceptions other than HttpRequestException propagate to the caller.
    ''' </summary>
    Public Async Function set_get_data(ByVal uri As Uri, postData As Dictionary(Of String, String)) As Task(Of String)
        Try
            Dim deviceInfo As New Windows.Security.ExchangeActiveSyncProvisioning.EasClientDeviceInformation()
            Using client As HttpClient = New HttpClient
                'set ssj_macID
                postData.Add("ssj_macID", deviceInfo.Id.ToString)
                postData.Add("ssj_soft_type", "SUB-VSPP")
                Dim content = New FormUrlEncodedContent(postData)
                Using response = Await client.PostAsync(uri, content)
                    ' A non-success status throws HttpRequestException here, which the catch below
                    ' turns into a Nothing result.
                    response.EnsureSuccessStatusCode()
                    Return Await response.Content.ReadAsStringAsync()
                End Using
            End Using
        Catch ex As HttpRequestException
        End Try
        Return Nothing
    End Function
End Class
