Imports Microsoft.Data.Sqlite

''' <summary>
''' A mailbox's index: an SQLite database at <see cref="MailAccount.IndexPath"/> with the tables
''' Messages (one row a message, keyed by its Print), People (the addresses on each message) and
''' Words (the words of each subject), which Mailbox.Rebuild clears and refills.
''' </summary>
Public Class MailIndex
    Implements IDisposable

    ''' <summary>
    ''' The one connection every method shares. The constructor opens it and only Dispose releases
    ''' it, so each query and update runs on it in turn.
    ''' </summary>
    Private ReadOnly Connection As SqliteConnection

    ''' <summary>
    ''' Every column but Id has a NOT NULL default, so Rows can read each one with GetString or
    ''' GetInt32 without checking for NULL. Print is UNIQUE, which the ON CONFLICT(Print) upsert in
    ''' Remember needs. People and Words have no key of their own and are indexed on Print, because
    ''' they are always deleted and refilled by Print. IF NOT EXISTS lets the same script run on
    ''' every writable open.
    ''' </summary>
    Private Const Schema As String =
        "CREATE TABLE IF NOT EXISTS Messages (Id INTEGER PRIMARY KEY AUTOINCREMENT, Print TEXT NOT NULL UNIQUE, ServerUid TEXT NOT NULL DEFAULT '', " &
        "Basket INTEGER NOT NULL DEFAULT 0, Path TEXT NOT NULL DEFAULT '', Present INTEGER NOT NULL DEFAULT 0, MessageId TEXT NOT NULL DEFAULT '', " &
        "FromName TEXT NOT NULL DEFAULT '', FromAddress TEXT NOT NULL DEFAULT '', ToLine TEXT NOT NULL DEFAULT '', CcLine TEXT NOT NULL DEFAULT '', " &
        "Subject TEXT NOT NULL DEFAULT '', Sent TEXT NOT NULL DEFAULT '', Received TEXT NOT NULL DEFAULT '', Bytes INTEGER NOT NULL DEFAULT 0, " &
        "Flags INTEGER NOT NULL DEFAULT 0, SpamScore REAL NOT NULL DEFAULT 0, SpamReason TEXT NOT NULL DEFAULT '', ServerState INTEGER NOT NULL DEFAULT 0, " &
        "Sha TEXT NOT NULL DEFAULT '', ThreadKey TEXT NOT NULL DEFAULT '', Trouble TEXT NOT NULL DEFAULT '');" &
        "CREATE TABLE IF NOT EXISTS People (Print TEXT NOT NULL, Address TEXT NOT NULL, Name TEXT NOT NULL DEFAULT '');" &
        "CREATE TABLE IF NOT EXISTS Words (Print TEXT NOT NULL, Word TEXT NOT NULL);" &
        "CREATE INDEX IF NOT EXISTS PeopleByPrint ON People (Print);" &
        "CREATE INDEX IF NOT EXISTS WordsByPrint ON Words (Print);"

    ''' <summary>SQLite is reached through the e_sqlite3 provider (see SQLitePCLRaw.provider.e_sqlite3.dll.config).</summary>
    Shared Sub New()
        ' Runs once, before the first instance is made, so the native SQLite library is chosen
        ' before any connection opens.
        SQLitePCL.raw.SetProvider(New SQLitePCL.SQLite3Provider_e_sqlite3())
    End Sub

    ''' <summary>Opens the index; Writable creates it with its tables when missing, otherwise it is opened read-only.</summary>
    Public Sub New(ByVal FilePath As String, ByVal Writable As Boolean)
        ' With pooling off, disposing really closes the file instead of leaving a pooled
        ' connection holding it. ReadOnly mode won't create a missing file, which is why
        ' KnownSenders checks that the index exists before opening it.
        Connection = New SqliteConnection(New SqliteConnectionStringBuilder With {
            .DataSource = FilePath, .Mode = If(Writable, SqliteOpenMode.ReadWriteCreate, SqliteOpenMode.ReadOnly), .Pooling = False}.ToString())
        ' The connection stays open for the life of the object.
        Connection.Open()
        ' The whole multi-statement schema goes through one Run. A read-only open skips it, so it
        ' relies on the tables already being there.
        If Writable Then Run(Schema)
    End Sub

    ''' <summary>Runs SQL whose values bind to @0, @1, …; returns the rows changed.</summary>
    Public Function Run(ByVal Sql As String, ByVal ParamArray Values() As Object) As Integer
        ' The count is what ExecuteNonQuery reports; Mark or Move on a Print that isn't stored
        ' changes 0 rows.
        Using Command = Made(Sql, Values)
            Return Command.ExecuteNonQuery()
        End Using
    End Function

    Private Function Made(ByVal Sql As String, ByVal Values() As Object) As SqliteCommand
        Dim Command = Connection.CreateCommand()
        Command.CommandText = Sql
        ' An empty array, as Counts and KnownUids pass, adds no parameters.
        For I As Integer = 0 To Values.Length - 1
            Command.Parameters.AddWithValue("@" & I.ToString(), If(Values(I), DBNull.Value))
        Next
        Return Command
    End Function

    ''' <summary>The number of messages in each basket.</summary>
    Public Function Counts() As Dictionary(Of MailBasket, Integer)
        ' A basket with no messages gets no entry, so a missing key means zero.
        Dim Result As New Dictionary(Of MailBasket, Integer)
        Using Command = Made("SELECT Basket, COUNT(*) FROM Messages GROUP BY Basket", {}), Reader = Command.ExecuteReader()
            While Reader.Read()
                ' The stored integer is cast back without a check, which is why MailBasket's
                ' numbers must stay fixed.
                Result(CType(Reader.GetInt32(0), MailBasket)) = Reader.GetInt32(1)
            End While
        End Using
        Return Result
    End Function

    ''' <summary>Adds or updates the row of a message by its Print, keeping its flags, and refills its People and Words.</summary>
    Public Sub Remember(ByVal Summary As MailSummary, ByVal RelativePath As String, ByVal Present As Boolean, ByVal Sha As String, ByVal ThreadKey As String)
        ' A new Print inserts a row; an existing one has every listed column overwritten. Flags,
        ' ServerState, Trouble and Id are not in the SET list, so marks made with Mark survive a
        ' re-index. Dates are written in the round-trip "O" form, which Stamp reads back with
        ' their kind.
        Run("INSERT INTO Messages (Print, ServerUid, Basket, Path, Present, MessageId, FromName, FromAddress, ToLine, CcLine, Subject, Sent, Received, Bytes, SpamScore, SpamReason, Sha, ThreadKey) " &
            "VALUES (@0, @1, @2, @3, @4, @5, @6, @7, @8, @9, @10, @11, @12, @13, @14, @15, @16, @17) " &
            "ON CONFLICT(Print) DO UPDATE SET ServerUid = excluded.ServerUid, Basket = excluded.Basket, Path = excluded.Path, Present = excluded.Present, " &
            "MessageId = excluded.MessageId, FromName = excluded.FromName, FromAddress = excluded.FromAddress, ToLine = excluded.ToLine, CcLine = excluded.CcLine, " &
            "Subject = excluded.Subject, Sent = excluded.Sent, Received = excluded.Received, Bytes = excluded.Bytes, SpamScore = excluded.SpamScore, " &
            "SpamReason = excluded.SpamReason, Sha = excluded.Sha, ThreadKey = excluded.ThreadKey",
            Summary.Print, If(Summary.Uid, ""), CInt(Summary.Basket), If(RelativePath, ""), If(Present, 1, 0), If(Summary.MessageId, ""),
            If(Summary.FromName, ""), If(Summary.FromAddress, ""), If(Summary.ToLine, ""), If(Summary.CcLine, ""), If(Summary.Subject, ""),
            Summary.Date.ToString("O"), Summary.Received.ToString("O"), Summary.Bytes, Summary.SpamScore, If(Summary.ScoreReason, ""), If(Sha, ""), If(ThreadKey, ""))

        ' People and Words are cleared first so that remembering a message again doesn't pile up
        ' duplicate rows. These are separate statements, with no transaction around them.
        Run("DELETE FROM People WHERE Print = @0", Summary.Print)
        Run("DELETE FROM Words WHERE Print = @0", Summary.Print)
        ' Addresses are lowered so lookups on People can compare them exactly. A Nothing
        ' FromAddress equals "" in Visual Basic and is skipped here.
        If Summary.FromAddress <> "" Then Run("INSERT INTO People (Print, Address, Name) VALUES (@0, @1, @2)", Summary.Print, Summary.FromAddress.ToLowerInvariant(), If(Summary.FromName, ""))
        For Each Line In {Summary.ToLine, Summary.CcLine}
            Dim Parsed As MimeKit.InternetAddressList = Nothing
            ' A line that fails to parse is skipped whole, so none of its recipients are recorded.
            If Not String.IsNullOrWhiteSpace(Line) AndAlso MimeKit.InternetAddressList.TryParse(Line, Parsed) Then
                For Each Person In Parsed.Mailboxes
                    Run("INSERT INTO People (Print, Address, Name) VALUES (@0, @1, @2)", Summary.Print, Person.Address.ToLowerInvariant(), If(Person.Name, ""))
                Next
            End If
        Next
        ' Example: the subject "Re: Your order (#42)" lowers and splits on the listed spaces and
        ' punctuation into "re", "your", "order" and "#42" ('#' is not a separator). Distinct
        ' stores a repeated word only once.
        For Each Word In If(Summary.Subject, "").ToLowerInvariant().Split(" ,.;:!?""'()[]<>-_/".ToCharArray(), StringSplitOptions.RemoveEmptyEntries).Distinct()
            Run("INSERT INTO Words (Print, Word) VALUES (@0, @1)", Summary.Print, Word)
        Next
    End Sub

    ''' <summary>Sets or clears a MailMark bit of a message.</summary>
    Public Sub Mark(ByVal Print As String, ByVal Bit As Integer, ByVal [On] As Boolean)
        ' Bit is a mask. With Flags 5 and Bit 4, setting leaves 5 and clearing gives 1.
        Run(If([On], "UPDATE Messages SET Flags = Flags | @1 WHERE Print = @0", "UPDATE Messages SET Flags = Flags & ~@1 WHERE Print = @0"), Print, Bit)
    End Sub

    ''' <summary>Notes that a message's file is gone.</summary>
    Public Sub Lost(ByVal Print As String)
        ' The row stays and only Present is cleared, so KnownUids stops listing its UID while its
        ' flags and basket are kept.
        Run("UPDATE Messages SET Present = 0 WHERE Print = @0", Print)
    End Sub

    Public Sub Move(ByVal Print As String, ByVal Basket As MailBasket)
        ' Only the basket changes; flags, path, People and Words stay as they were.
        Run("UPDATE Messages SET Basket = @1 WHERE Print = @0", Print, CInt(Basket))
    End Sub

    Public Sub Drop(ByVal Print As String)
        ' Unlike Lost, nothing of the message is kept, so a later Remember of the same Print
        ' starts again with Flags 0.
        Run("DELETE FROM Messages WHERE Print = @0", Print)
        Run("DELETE FROM People WHERE Print = @0", Print)
        Run("DELETE FROM Words WHERE Print = @0", Print)
    End Sub

    ''' <summary>The row of a message, or Nothing.</summary>
    Public Function Row(ByVal Print As String) As MailRow
        ' Print is UNIQUE, so at most one row comes back.
        Return Rows("SELECT * FROM Messages WHERE Print = @0", Print).FirstOrDefault()
    End Function

    ''' <summary>The rows of a basket; a Filter other than "" keeps those whose sender or subject holds it.</summary>
    Public Function Rows(ByVal Basket As MailBasket, ByVal Filter As String) As IEnumerable(Of MailRow)
        ' Rows come in ascending order of the Sent text.
        If String.IsNullOrEmpty(Filter) Then Return Rows("SELECT * FROM Messages WHERE Basket = @0 ORDER BY Sent", CInt(Basket))
        ' The % on both sides lets the filter match anywhere in the text; for example "inv"
        ' matches the subject "Invoice 12". SQLite's LIKE ignores case only for ASCII letters.
        Return Rows("SELECT * FROM Messages WHERE Basket = @0 AND (Subject LIKE @1 OR FromAddress LIKE @1 OR FromName LIKE @1) ORDER BY Sent", CInt(Basket), "%" & Filter & "%")
    End Function

    ''' <summary>The server UIDs of the messages that are stored: present, with no trouble.</summary>
    Public Function KnownUids() As ICollection(Of String)
        ' Ordinal comparison keeps apart UIDs that differ only in case.
        Dim Result As New HashSet(Of String)(StringComparer.Ordinal)
        ' Rows marked as missing, rows with trouble, and rows without a server UID are left out.
        Using Command = Made("SELECT ServerUid FROM Messages WHERE Present = 1 AND Trouble = '' AND ServerUid <> ''", {}), Reader = Command.ExecuteReader()
            While Reader.Read()
                Result.Add(Reader.GetString(0))
            End While
        End Using
        Return Result
    End Function

    ''' <summary>
    ''' Columns are looked up by name, so the column order of SELECT * doesn't matter. MessageId,
    ''' Sha, ThreadKey and Trouble are not copied into MailRow.
    ''' </summary>
    Private Function Rows(ByVal Sql As String, ByVal ParamArray Values() As Object) As List(Of MailRow)
        Dim Result As New List(Of MailRow)
        Using Command = Made(Sql, Values), Reader = Command.ExecuteReader()
            While Reader.Read()
                Result.Add(New MailRow With {
                    .Id = Reader.GetInt64(Reader.GetOrdinal("Id")),
                    .Print = Reader.GetString(Reader.GetOrdinal("Print")),
                    .ServerUid = Reader.GetString(Reader.GetOrdinal("ServerUid")),
                    .Basket = CType(Reader.GetInt32(Reader.GetOrdinal("Basket")), MailBasket),
                    .Path = Reader.GetString(Reader.GetOrdinal("Path")),
                    .Present = Reader.GetInt32(Reader.GetOrdinal("Present")) <> 0,
                    .FromName = Reader.GetString(Reader.GetOrdinal("FromName")),
                    .FromAddress = Reader.GetString(Reader.GetOrdinal("FromAddress")),
                    .ToLine = Reader.GetString(Reader.GetOrdinal("ToLine")),
                    .CcLine = Reader.GetString(Reader.GetOrdinal("CcLine")),
                    .Subject = Reader.GetString(Reader.GetOrdinal("Subject")),
                    .Sent = Stamp(Reader.GetString(Reader.GetOrdinal("Sent"))),
                    .Received = Stamp(Reader.GetString(Reader.GetOrdinal("Received"))),
                    .Bytes = Reader.GetInt64(Reader.GetOrdinal("Bytes")),
                    .Flags = Reader.GetInt32(Reader.GetOrdinal("Flags")),
                    .SpamScore = Reader.GetDouble(Reader.GetOrdinal("SpamScore")),
                    .SpamReason = Reader.GetString(Reader.GetOrdinal("SpamReason")),
                    .ServerState = Reader.GetInt32(Reader.GetOrdinal("ServerState"))})
            End While
        End Using
        ' The whole result is read into a list before returning, so the reader is already closed
        ' when callers iterate and the connection is free for the next command.
        Return Result
    End Function

    ''' <summary>
    ''' Text that doesn't parse, such as the '' default, gives DateTime.MinValue rather than an
    ''' exception. RoundtripKind keeps the kind that "O" wrote, so a value ending in Z reads back as
    ''' Utc.
    ''' </summary>
    Private Shared Function Stamp(ByVal Text As String) As DateTime
        Dim Value As DateTime
        Return If(DateTime.TryParse(Text, Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.RoundtripKind, Value), Value, DateTime.MinValue)
    End Function

    ''' <summary>
    ''' With pooling off, this releases the database file.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Connection.Dispose()
    End Sub

End Class
