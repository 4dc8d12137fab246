' Runs the program's command protocol against a device, most tests once for part 001 and once for
' part 002, and checks the text reply to each four-letter command and its argument. Most tests
' start from Open_Shop, which leaves "|" as the separator and the shop database open with its
' tables, index and rows, so later commands depend on that state. Several commands only make sense
' after another: NEXT after READ or FLDS, ENDS to cut a list short, and SEPR, DATE and MAXR shape
' the READ replies that follow them. Files are set up and checked on the host through File_At,
' using the same device paths that the commands carry.
Imports System.IO
Imports Xunit

''' <summary>The PC's commands, sent to a program that listens (-L) on a new device.</summary>
Public Class CommandTests

    Private Const Shop As String = "Data Source = \My Documents\shop.sdf"

    ''' <summary>Starts the program and has it make and open \My Documents\shop.sdf, with two tables, an index and three items.</summary>
    Private Shared Function Open_Shop(ByVal device As Device) As PC
        Dim pc As PC = device.Serve()
        ' The database file is made inside \My Documents and SQLite does not create folders, so
        ' the folder must exist before CREA.
        Directory.CreateDirectory(device.File_At("\My Documents"))
        ' The separator set here is what later replies such as READ's header and rows use, as the
        ' SEPR test shows with ";".
        Assert.Equal("SEPO", pc.Ask("SEPR|"))
        Assert.Equal("CROK", pc.Ask("CREA" & Shop))
        Assert.StartsWith("OPOK", pc.Ask("OPEN" & Shop))
        ' items.id is an AUTOINCREMENT key, which FLDS later marks as the identity column; shops'
        ' code default 7 and the unique index ix_town feed the FLDS and INDX tests.
        For Each sSql As String In {
                "create table items (id INTEGER PRIMARY KEY AUTOINCREMENT, name nvarchar(20), price real, sold datetime)",
                "create table shops (code int default 7, town nvarchar(30), ref uniqueidentifier)",
                "create unique index ix_town on shops (town)",
                "insert into items (name, price, sold) values ('pen', 2.5, '2024-03-05 10:20:30')",
                "insert into items (name, price, sold) values ('ink', 0.75, '2024-03-06 08:00:00')",
                "insert into items (name, price, sold) values ('pad', 4, null)"}
            ' SQLR is followed by the changed-row count, which differs per statement, so only the
            ' code is checked.
            Assert.StartsWith("SQLR", pc.Ask("EXEC" & sSql))
        Next
        Return pc
    End Function

    <Theory, InlineData("001"), InlineData("002")>
    Public Sub SEPR_and_DATE_set_what_READ_sends(ByVal part As String)
        Using device As New Device(part)
            Dim pc As PC = Open_Shop(device)
            Assert.Equal("SEPO", pc.Ask("SEPR;"))
            Assert.Equal("DATO", pc.Ask("DATEyyyy-MM-dd"))
            ' With ";" in place of "|" both the header and the row use it, and the yyyy-MM-dd
            ' format trims sold from '2024-03-05 10:20:30' to 2024-03-05.
            Assert.Equal("HEDRname,NVarChar;sold,DateTime;", pc.Ask("READselect name, sold from items"))
            Assert.Equal("NEXTpen;2024-03-05;", pc.Reply())
        End Using
    End Sub

    <Theory, InlineData("001"), InlineData("002")>
    Public Sub DBAS_lists_the_databases_with_their_version_but_not_in_ignored_folders(ByVal part As String)
        Using device As New Device(part)
            Directory.CreateDirectory(device.File_At("\My Documents\old"))
            File.WriteAllText(device.File_At("\My Documents\old\legacy.sdf"), "12345678SSCE Database")
            Directory.CreateDirectory(device.File_At("\Skip"))
            File.WriteAllText(device.File_At("\Skip\hidden.sdf"), "12345678SSCE Database")
            Directory.CreateDirectory(device.File_At("\Program Files\" & device.Name))
            ' ignore.txt sits under \Program Files\ in the folder named by device.Name and names
            ' /Skip in the forward-slash form the listing uses, so \Skip\hidden.sdf is expected to
            ' be missing from DBAS.
            File.WriteAllText(device.File_At("\Program Files\" & device.Name & "\ignore.txt"), "/Skip" & vbLf)
            Dim pc As PC = Open_Shop(device)
            ' Paths come back with forward slashes, each followed by a version: legacy.sdf, only a
            ' short text file, is expected as 2, and shop.sdf, made by CREA, as 3.
            Assert.Equal("DBAS/My Documents/old/legacy.sdf|2|/My Documents/shop.sdf|3|", pc.Ask("DBAS|"))
        End Using
    End Sub

    <Theory, InlineData("001"), InlineData("002")>
    Public Sub CREA_makes_a_database_and_again_answers_ERRS(ByVal part As String)
        Using device As New Device(part)
            Dim pc As PC = device.Serve()
            Assert.Equal("CROK", pc.Ask("CREAData Source = \new.sdf"))
            Assert.True(File.Exists(device.File_At("\new.sdf")))
            ' SqlCeEngine.CreateDatabase throws when the file already exists, so the second CREA
            ' is expected to give ERRS rather than overwrite it.
            Assert.StartsWith("ERRS", pc.Ask("CREAData Source = \new.sdf"))
        End Using
    End Sub

    <Theory, InlineData("001"), InlineData("002")>
    Public Sub OPEN_answers_OPOK_with_the_tables_and_OPER_for_a_missing_file(ByVal part As String)
        Using device As New Device(part)
            Dim pc As PC = Open_Shop(device)
            ' Opening the already open database again still answers OPOK with each table and its
            ' type.
            Assert.Equal("OPOKitems,TABLE|shops,TABLE|", pc.Ask("OPEN" & Shop))
            Assert.StartsWith("OPER", pc.Ask("OPENData Source = \My Documents\missing.sdf"))
            ' After the failed OPEN, clicking Exit is expected to end the program.
            Screen.Click("Exit")
            Assert.True(device.Ended())
        End Using
    End Sub

    <Theory, InlineData("001"), InlineData("002")>
    Public Sub TABL_lists_the_tables_and_views(ByVal part As String)
        Using device As New Device(part)
            Dim pc As PC = Open_Shop(device)
            ' A CREATE VIEW changes no rows, and the count is a difference of SQLite's
            ' total_changes, which DDL leaves unchanged, hence SQLR0.
            Assert.Equal("SQLR0", pc.Ask("EXECcreate view cheap as select * from items where price < 3"))
            ' The view is listed with type VIEW alongside the two tables.
            Assert.Equal("TABLcheap,VIEW|items,TABLE|shops,TABLE|", pc.Ask("TABL"))
        End Using
    End Sub

    <Theory, InlineData("001"), InlineData("002")>
    Public Sub EXEC_answers_the_row_count_and_ERRS_with_the_message_for_bad_SQL(ByVal part As String)
        Using device As New Device(part)
            Dim pc As PC = Open_Shop(device)
            ' Two of the three items cost under 3 (pen 2.5 and ink 0.75, while pad is 4), hence
            ' SQLR2.
            Assert.Equal("SQLR2", pc.Ask("EXECupdate items set price = 1 where price < 3"))
            Dim sError As String = pc.Ask("EXECupdate nowhere set x = 1")
            Assert.StartsWith("ERRS", sError)
            ' The ERRS reply carries SQLite's own message text, which SqlCeException keeps.
            Assert.Contains("no such table: nowhere", sError)
        End Using
    End Sub

    <Theory, InlineData("001"), InlineData("002")>
    Public Sub READ_sends_the_header_and_rows_until_EOFI(ByVal part As String)
        Using device As New Device(part)
            Dim pc As PC = Open_Shop(device)
            Assert.Equal("DATO", pc.Ask("DATEdd/MM/yyyy"))
            ' Types come from the declared ones via Base_Type and SqlDbType spelling: INTEGER
            ' gives int and so Int, real gives Real, nvarchar(20) gives NVarChar, and datetime
            ' gives DateTime.
            Assert.Equal("HEDRid,Int|name,NVarChar|price,Real|sold,DateTime|", pc.Ask("READselect * from items"))
            ' The first row comes as a second reply to READ without a NEXT; each later row needs
            ' one.
            Assert.Equal("NEXT1|pen|2.5|05/03/2024|", pc.Reply())
            Assert.Equal("NEXT2|ink|0.75|06/03/2024|", pc.Ask("NEXT"))
            ' pad's null sold value gives an empty field, and its price 4 shows without decimals.
            Assert.Equal("NEXT3|pad|4||", pc.Ask("NEXT"))
            Assert.Equal("EOFI", pc.Ask("NEXT"))
        End Using
    End Sub

    <Theory, InlineData("001"), InlineData("002")>
    Public Sub READ_stops_at_ENDS_and_at_MAXR_and_answers_ERRS_for_bad_SQL(ByVal part As String)
        Using device As New Device(part)
            Dim pc As PC = Open_Shop(device)
            pc.Ask("READselect name from items")
            Assert.Equal("NEXTpen|", pc.Reply())
            ' ENDS stops the rows early and is answered EOFI, even though ink and pad are still
            ' unread.
            Assert.Equal("EOFI", pc.Ask("ENDS"))
            ' MAXR2 caps later READs at two rows, so EOFI follows ink while pad remains; this
            ' command's reply is not checked.
            pc.Send("MAXR2")
            pc.Ask("READselect name from items")
            Assert.Equal("NEXTpen|", pc.Reply())
            Assert.Equal("NEXTink|", pc.Ask("NEXT"))
            Assert.Equal("EOFI", pc.Ask("NEXT"))
            ' An unknown column makes READ itself answer ERRS instead of a header.
            Assert.StartsWith("ERRS", pc.Ask("READselect nothing from items"))
        End Using
    End Sub

    <Theory, InlineData("001"), InlineData("002")>
    Public Sub CNTR_answers_the_count(ByVal part As String)
        Using device As New Device(part)
            Dim pc As PC = Open_Shop(device)
            ' The count of the three items comes back bare; the RecCount alias does not appear in
            ' the reply.
            Assert.Equal("CNTR3", pc.Ask("CNTRselect count(*) as RecCount from items"))
        End Using
    End Sub

    ''' <summary>
    ''' 001 is expected to give int as the number 3 and 002 as the name int, matching the number and
    ''' name forms of Data_Type.
    ''' </summary>
    <Theory, InlineData("001", "3"), InlineData("002", "int")>
    Public Sub FLDS_marks_the_identity_column_and_stops_at_ENDS(ByVal part As String, ByVal sIntType As String)
        Using device As New Device(part)
            Dim pc As PC = Open_Shop(device)
            Dim sId As String = pc.Ask("FLDSitems")
            Assert.StartsWith("FLDS||items|id|", sId)
            Assert.Contains("|" & sIntType & "|", sId)
            ' The id row ends with three 1 fields and an empty one, where the name row that
            ' follows ends with zeros.
            Assert.EndsWith("|1|1|1||", sId)
            Assert.EndsWith("|0|0|0||", pc.Ask("NEXT"))
            Assert.StartsWith("FLDS||items|price|", pc.Ask("NEXT"))
            Assert.StartsWith("FLDS||items|sold|", pc.Ask("NEXT"))
            ' ENDF follows sold, the fourth and last column of items.
            Assert.Equal("ENDF", pc.Ask("NEXT"))
            ' shops' first column, code, ends with 7, its declared default.
            Assert.EndsWith("|0|0|0|7|", pc.Ask("FLDSshops"))
            ' ENDS cuts shops' column list short, and a following SEPR is still answered normally.
            pc.Send("ENDS")
            Assert.Equal("SEPO", pc.Ask("SEPR|"))
        End Using
    End Sub

    <Theory, InlineData("001"), InlineData("002")>
    Public Sub FLST_lists_name_type_and_length_for_two_tables(ByVal part As String)
        Using device As New Device(part)
            Dim pc As PC = Open_Shop(device)
            ' FLST gives type numbers even for 002, whose FLDS gives names: int 3, nvarchar 130,
            ' real 4, datetime 135 and uniqueidentifier 72, with the declared length (20, 30) or 0
            ' where there is none.
            Assert.Equal("FLSTid,3,0|name,130,20|price,4,0|sold,135,0|code,3,0|town,130,30|ref,72,0|", pc.Ask("FLSTitems shops"))
        End Using
    End Sub

    <Theory, InlineData("001"), InlineData("002")>
    Public Sub INDX_sends_the_indexes_of_a_table(ByVal part As String)
        Using device As New Device(part)
            Dim pc As PC = Open_Shop(device)
            Dim sIndex As String() = pc.Ask("INDXshops").Split("|"c)
            ' Fields 6 and 7 are expected to be False and True; ix_town is a unique index and not
            ' a primary key.
            Assert.Equal({"INDX", "", "shops", "", "", "ix_town", "False", "True"}, sIndex.Take(8))
            Assert.Equal("town", sIndex(17))
            ' shops has one single-column index, so one row comes before ENDI.
            Assert.Equal("ENDI", pc.Ask("NEXT"))
        End Using
    End Sub

    <Theory, InlineData("001"), InlineData("002")>
    Public Sub CLRS_and_CLDB_close_the_rows_and_the_database(ByVal part As String)
        Using device As New Device(part)
            Dim pc As PC = Open_Shop(device)
            pc.Ask("READselect name from items")
            pc.Reply()
            Assert.Equal("EOFI", pc.Ask("ENDS"))
            Assert.Equal("CLRO", pc.Ask("CLRS"))
            Assert.Equal("CLOK", pc.Ask("CLDB"))
            ' After CLDB the same database opens again and lists its tables.
            Assert.Equal("OPOKitems,TABLE|shops,TABLE|", pc.Ask("OPEN" & Shop))
        End Using
    End Sub

    <Theory, InlineData("001"), InlineData("002")>
    Public Sub COMP_answers_the_bytes_saved_and_ERRS_for_a_file_that_is_not_a_database(ByVal part As String)
        Using device As New Device(part)
            Dim pc As PC = device.Serve()
            Directory.CreateDirectory(device.File_At("\My Documents"))
            Assert.Equal("SEPO", pc.Ask("SEPR|"))
            Assert.Equal("CROK", pc.Ask("CREAData Source = \My Documents\Shop.sdf"))
            Assert.StartsWith("OPOK", pc.Ask("OPENData Source = \My Documents\Shop.sdf"))
            pc.Ask("EXECcreate table notes (body nvarchar(100))")
            ' 2000 rows inserted and then deleted leave free pages inside the file, so compaction
            ' must shrink it.
            pc.Ask("EXECwith recursive n(i) as (select 1 union all select i + 1 from n where i < 2000) " &
                   "insert into notes select 'note number ' || i from n")
            pc.Ask("EXECdelete from notes")
            Dim sizeBefore As Long = New FileInfo(device.File_At("\My Documents\Shop.sdf")).Length
            Dim sSaved As String = pc.Ask("COMP\My Documents\Shop.sdf")
            ' The compacted file is found by listing *.sdf, so exactly one must remain in the
            ' folder, or Single throws.
            Dim sizeAfter As Long = New DirectoryInfo(device.File_At("\My Documents")).GetFiles("*.sdf").Single().Length
            Assert.True(sizeAfter < sizeBefore)
            ' The bytes saved are the size difference, grouped as #,##0 formats it; 40960, for
            ' instance, gives 40,960 under an English culture.
            Assert.Equal("COOK" & (sizeBefore - sizeAfter).ToString("#,##0") & " bytes saved by compact operation", sSaved)
            Assert.Equal("OPOKnotes,TABLE|", pc.Ask("OPENData Source = \My Documents\Shop.sdf"))
            Assert.True(File.Exists(device.File_At("\My Documents\Shop.sdf")), "the name keeps its case")
            File.WriteAllText(device.File_At("\notes.sdf"), "not a database, only some text that is long enough")
            ' A text file named .sdf is not a database, so compacting it is expected to give ERRS.
            Assert.StartsWith("ERRS", pc.Ask("COMP\notes.sdf"))
        End Using
    End Sub

    <Theory, InlineData("001"), InlineData("002")>
    Public Sub KILL_deletes_the_database(ByVal part As String)
        Using device As New Device(part)
            Dim pc As PC = Open_Shop(device)
            ' KILL is expected to delete the file even though Open_Shop left the database open.
            Assert.Equal("KIOK", pc.Ask("KILL\My Documents\shop.sdf"))
            Assert.False(File.Exists(device.File_At("\My Documents\shop.sdf")))
        End Using
    End Sub

    <Theory, InlineData("001"), InlineData("002")>
    Public Sub INFO_sends_the_full_name_times_and_size(ByVal part As String)
        Using device As New Device(part)
            Dim pc As PC = Open_Shop(device)
            Dim sInfo As String() = pc.Ask("INFO\My Documents\shop.sdf").Split("|"c)
            ' The device path comes back with forward slashes.
            Assert.Equal("INFO/My Documents/shop.sdf", sInfo(0))
            For i As Integer = 1 To 3
                ' Fields 1 to 3 are three timestamps, each as two-digit day, three-letter month,
                ' four-digit year and a 24-hour time.
                Assert.Matches("^\d\d/[A-Z][a-z]{2}/\d{4} \d\d:\d\d:\d\d$", sInfo(i))
            Next
            ' Field 4 is the file's size, grouped as #,##0 formats it.
            Assert.Equal(New FileInfo(device.File_At("\My Documents\shop.sdf")).Length.ToString("#,##0"), sInfo(4))
        End Using
    End Sub

    <Theory, InlineData("001"), InlineData("002")>
    Public Sub FLDR_lists_the_subfolders_sorted_and_NEWF_makes_one(ByVal part As String)
        Using device As New Device(part)
            For Each sFolder As String In {"\My Documents\b", "\My Documents\A", "\My Documents\c"}
                Directory.CreateDirectory(device.File_At(sFolder))
            Next
            File.WriteAllText(device.File_At("\My Documents\note.txt"), "")
            Dim pc As PC = device.Serve()
            Assert.Equal("SEPO", pc.Ask("SEPR|"))
            ' note.txt is a file, so FLDR lists only the three folders.
            Assert.Equal("FLDRA|b|c|", pc.Ask("FLDR\My Documents"))
            ' The reply to NEWF is expected to contain the new folder's name between separators.
            Assert.Contains("|Data|", pc.Ask("NEWF\Data"))
            Assert.True(Directory.Exists(device.File_At("\Data")))
            ' A folder cannot be made beneath a file, so NFER is expected.
            Assert.StartsWith("NFER", pc.Ask("NEWF\My Documents\note.txt\sub"))
        End Using
    End Sub

    <Fact>
    Public Sub EXCL_of_002_answers_OPOK_for_a_free_file_and_OPER_for_a_missing_one()
        Using device As New Device("002")
            Dim pc As PC = device.Serve()
            Assert.Equal("CROK", pc.Ask("CREAData Source = \free.sdf"))
            ' EXCL answers a bare OPOK for a file no one holds and OPER for a missing one; only
            ' part 002 is tested here.
            Assert.Equal("OPOK", pc.Ask("EXCL\free.sdf"))
            Assert.Equal("OPER", pc.Ask("EXCL\missing.sdf"))
        End Using
    End Sub

End Class
