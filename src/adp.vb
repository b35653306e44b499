' Stores people records in a SQLite file resolved through the current web request.
' PeopleRepository owns one sqlConn wrapper. Each data method opens it, runs a command, and closes
' it on both the success and the exception path. Instead of throwing, methods report failure
' through their return value (False, 0 or Nothing) after writing the exception message to a log
' file. clsPeople carries one row, and its nullable date maps to a NULL dDOB. CreateTable builds
' and seeds the table on first use and treats an existing table as success.
Option Compare Text
Imports System.Web.HttpContext
Imports System.Data.SQLite
Imports System.IO
Imports System.Text

Public Class PeopleRepository

    ''' <summary>
    ''' The same connection object is reused by every method of this instance, so each Open must be
    ''' matched by a Close before the method returns.
    ''' </summary>
    Dim dbCon As New sqlConn

    Friend Sub openDbConn()
        dbCon.Open()
    End Sub

    Friend Sub closeDbConn()
        dbCon.Close()
    End Sub

    Friend Sub WriteLog(ByVal errorIn As String, ByVal errorMsg As String, Optional ByVal sInfo As String = "")

        ' Opened in append mode, so each call adds one entry to the end of a log file located
        ' through MapPath.
        Dim sw As StreamWriter = New StreamWriter(Current.Server.MapPath("_adp_err.log"), True, System.Text.Encoding.Default)
        ' Each entry holds the timestamp, the method name, the message, optional extra info and a
        ' blank separator line.
        sw.WriteLine(Now.ToString("dd-MMM-yyyy HH:mm") & " - " & errorIn & vbCrLf & errorMsg & vbCrLf & sInfo & vbCrLf)
        sw.Close()

    End Sub

    Friend Function WriteMsg(ByVal sMsg As String, ByVal sCSS As String) As String
        ' Both arguments are inserted unchanged; for example, WriteMsg("Saved", "msg") returns
        ' <p><span class="msg">Saved</span></p>.
        Return "<p><span class=""" & sCSS & """>" & sMsg & "</span></p>"
    End Function

    Friend Function CreateTable() As Boolean

        Dim mySQLiteCommand As New SQLiteCommand
        Dim mySQL As New StringBuilder

        Try
            Me.openDbConn()

            mySQLiteCommand.Connection = Me.dbCon.thisConn

            mySQL.Append("CREATE TABLE tblpeople (")
            mySQL.Append("  ID INTEGER PRIMARY KEY AUTOINCREMENT,")
            mySQL.Append("  sFirstName TEXT NOT NULL DEFAULT '',")
            mySQL.Append("  sLastName TEXT NOT NULL DEFAULT '',")
            ' dDOB is nullable, so a person with no date of birth is stored as NULL.
            mySQL.Append("  dDOB DATE DEFAULT NULL")
            mySQL.Append(")")

            mySQLiteCommand.CommandText = mySQL.ToString
            mySQLiteCommand.ExecuteNonQuery()

            mySQL = New StringBuilder

            ' Seeding runs only after CREATE TABLE succeeds; on an existing table that statement
            ' throws first, so rows are never seeded twice.
            mySQL.Append("INSERT INTO tblpeople (sFirstName, sLastName, dDOB) VALUES")
            mySQL.Append(vbTab & "('Fred', 'Smith', '2015-08-15'),")
            mySQL.Append(vbTab & "('John', 'Doe', '1966-03-12'),")
            mySQL.Append(vbTab & "('Angelina', 'Falls', '1991-11-08')")

            mySQLiteCommand.CommandText = mySQL.ToString
            mySQLiteCommand.ExecuteNonQuery()

            Me.closeDbConn()
            Return True

        Catch ex As Exception
            Me.closeDbConn()
            ' An existing table is detected from the message text, counts as success and is not
            ' logged.
            If (ex.Message.IndexOf("table tblpeople already exists") > -1) Then
                Return True
            Else
                Me.WriteLog("CreateTable", ex.Message)
                Return False
            End If
        End Try

    End Function

    Friend Function collPeople() As Collection

        Dim ret As New Collection
        Dim tmp As clsPeople
        Dim mySQLiteCommand As New SQLiteCommand
        Dim mySqLiteReader As SQLiteDataReader

        Try
            Me.openDbConn()
            mySQLiteCommand.Connection = Me.dbCon.thisConn
            mySQLiteCommand.CommandText = "select ID,sLastName,sFirstName,dDOB from tblPeople order by sLastName"
            mySqLiteReader = mySQLiteCommand.ExecuteReader

            ' With no rows the method returns an empty Collection, so Nothing always means an
            ' error.
            If (mySqLiteReader.HasRows) Then

                Do While mySqLiteReader.Read
                    tmp = New clsPeople
                    ' Ordinals follow the column order of the SELECT.
                    tmp.ID = mySqLiteReader.GetInt32(0)
                    tmp.sLastName = mySqLiteReader.GetString(1)
                    tmp.sFirstName = mySqLiteReader.GetString(2)

                    ' A NULL dDOB leaves DateOfBirth without a value.
                    If (Not IsDBNull(mySqLiteReader.GetValue(3))) Then
                        tmp.DateOfBirth = CDate(mySqLiteReader.GetValue(3))
                    End If
                    ret.Add(tmp)
                Loop

            End If

            mySqLiteReader.Close()
            Me.closeDbConn()
            Return ret

        Catch ex As Exception
            Me.closeDbConn()
            Me.WriteLog("colPeople", ex.Message)
            Return Nothing
        End Try

    End Function

    Friend Function GetPeopleById(ByVal ItemID As Integer) As clsPeople

        ' When no row matches, this object is returned with ID 0 and empty names; Nothing is
        ' returned only on error.
        Dim ret As New clsPeople
        Dim mySQLiteCommand As New SQLiteCommand
        Dim mySqLiteReader As SQLiteDataReader

        Try
            Me.openDbConn()
            mySQLiteCommand.Connection = Me.dbCon.thisConn
            mySQLiteCommand.CommandText = "select ID,sLastName,sFirstName,dDOB from tblPeople where ID = ? limit 1"
            mySQLiteCommand.Parameters.AddWithValue("@ID", ItemID)
            mySqLiteReader = mySQLiteCommand.ExecuteReader

            If (mySqLiteReader.HasRows) Then

                mySqLiteReader.Read()
                ret.ID = mySqLiteReader.GetInt32(0)
                ret.sLastName = mySqLiteReader.GetString(1)
                ret.sFirstName = mySqLiteReader.GetString(2)

                If (Not IsDBNull(mySqLiteReader.GetValue(3))) Then
                    ret.DateOfBirth = CDate(mySqLiteReader.GetValue(3))
                End If

            End If

            mySqLiteReader.Close()

            Me.closeDbConn()
            Return ret

        Catch ex As Exception
            Me.closeDbConn()
            Me.WriteLog("GetPeopleById", ex.Message)
            Return Nothing
        End Try
    End Function

    Friend Function AddPeople(ByVal cls As clsPeople) As Integer

        Dim mySQLiteCommand As New SQLiteCommand

        Try
            Me.openDbConn()

            mySQLiteCommand.Connection = Me.dbCon.thisConn
            ' The parameters fill the ? placeholders in the order they are added, so the Add calls
            ' must follow the order of the column list.
            mySQLiteCommand.CommandText = "insert into tblPeople (sLastName,sFirstName,dDOB) values (?,?,?)"
            mySQLiteCommand.Parameters.AddWithValue("@sLastName", cls.sLastName)
            mySQLiteCommand.Parameters.AddWithValue("@sFirstName", cls.sFirstName)

            If (Not cls.DateOfBirth.HasValue) Then
                mySQLiteCommand.Parameters.AddWithValue("@dDOB", DBNull.Value)
            Else
                mySQLiteCommand.Parameters.AddWithValue("@dDOB", cls.DateOfBirth)
            End If

            mySQLiteCommand.ExecuteNonQuery()

            ' The parameters are cleared so the reused command runs the parameterless rowid query.
            mySQLiteCommand.Parameters.Clear()

            ' The connection is still open, so last_insert_rowid reports the ID created by the
            ' insert just above.
            mySQLiteCommand.CommandText = "select last_insert_rowid()"

            ' The new ID is also written back into the caller's object.
            cls.ID = CInt(mySQLiteCommand.ExecuteScalar())

            Me.closeDbConn()
            Return cls.ID

        Catch ex As Exception
            Me.closeDbConn()
            Me.WriteLog("AddPeople", ex.Message)
            ' 0 works as the failure value because SQLite rowids start at 1.
            Return 0
        End Try

    End Function

    Friend Function UpdatePeople(ByVal cls As clsPeople) As Boolean

        Dim mySQLiteCommand As New SQLiteCommand

        Try

            Me.openDbConn()

            mySQLiteCommand.Connection = Me.dbCon.thisConn
            ' The ? placeholders are filled in Add order: last name, first name, date, then ID.
            mySQLiteCommand.CommandText = "update tblPeople set sLastName = ?, sFirstName = ?, dDOB = ? where ID = ?"
            mySQLiteCommand.Parameters.AddWithValue("@sLastName", cls.sLastName)
            mySQLiteCommand.Parameters.AddWithValue("@sFirstName", cls.sFirstName)

            If (Not cls.DateOfBirth.HasValue) Then
                mySQLiteCommand.Parameters.AddWithValue("@dDOB", DBNull.Value)
            Else
                mySQLiteCommand.Parameters.AddWithValue("@dDOB", cls.DateOfBirth)
            End If

            mySQLiteCommand.Parameters.AddWithValue("@ID", cls.ID)

            ' The affected-row count is not read, so an ID with no matching row still returns
            ' True.
            mySQLiteCommand.ExecuteNonQuery()

            Me.closeDbConn()
            Return True

        Catch ex As Exception
            Me.closeDbConn()
            Me.WriteLog("UpdatePeople", ex.Message)
            Return False
        End Try

    End Function

    Friend Function DeletePeople(ByVal ItemID As Integer) As Boolean

        Dim mySQLiteCommand As New SQLiteCommand

        Try
            Me.openDbConn()
            mySQLiteCommand.Connection = Me.dbCon.thisConn
            mySQLiteCommand.CommandText = "delete from tblPeople where ID = ?"
            mySQLiteCommand.Parameters.AddWithValue("@ID", ItemID)
            ' As with update, a missing ID still returns True.
            mySQLiteCommand.ExecuteNonQuery()
            Me.closeDbConn()
            Return True
        Catch ex As Exception
            Me.closeDbConn()
            Me.WriteLog("DeletePeople", ex.Message)
            Return False
        End Try

    End Function

End Class

Friend Class clsPeople

    Private _ID As Integer = 0
    Private _sLastName As String = ""
    Private _sFirstName As String = ""
    ''' <summary>
    ''' Nothing means no date of birth is known.
    ''' </summary>
    Private _DateOfBirth As Nullable(Of Date) = Nothing

    Public Property ID() As Integer
        Get
            Return _ID
        End Get
        Set(ByVal value As Integer)
            _ID = value
        End Set
    End Property

    Public Property sLastName() As String
        Get
            Return _sLastName
        End Get
        Set(ByVal value As String)
            _sLastName = value
        End Set
    End Property

    Public Property sFirstName() As String
        Get
            Return _sFirstName
        End Get
        Set(ByVal value As String)
            _sFirstName = value
        End Set
    End Property

    Public Property DateOfBirth() As Nullable(Of Date)
        Get
            Return _DateOfBirth
        End Get
        Set(ByVal value As Nullable(Of Date))
            _DateOfBirth = value
        End Set
    End Property

End Class

Friend Class sqlConn

    Private _thisConn As SQLiteConnection

    Friend ReadOnly Property thisConn As SQLiteConnection
        Get
            Return _thisConn
        End Get
    End Property

    Friend Sub New()
        Dim sqlite As New SQLiteConnection
        ' MapPath resolves the file against the current request, so this constructor needs an
        ' active HttpContext.
        sqlite.ConnectionString = "Data Source=" & Current.Server.MapPath("classdemo.db") & ";Version=3;New=True;"
        _thisConn = sqlite
    End Sub

    Friend Sub Close()

        ' Closing only when open lets the catch blocks call Close even when Open itself failed.
        If (_thisConn.State = ConnectionState.Open) Then
            _thisConn.Close()
        End If

    End Sub

    Friend Sub Open()
        _thisConn.Open()
    End Sub

End Class
