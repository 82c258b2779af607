''' <summary>
''' Exercises three DesktopExternalDataSource entry points on real files: a two-pass SQLite load, an
''' assignment built from a request, and map conversion in the shared temp maps folder. Each test
''' writes its inputs, calls the source and reads the results back from disk.
''' </summary>
Public Class DesktopExternalDataSourceTests

    <Fact>
    Public Sub LoadExternalDBFromJFL_replaces_a_known_foid_and_adds_new_fields_as_columns()
        Dim sFolder As String = NewFolder()
        Dim sJFL As String = Path.Combine(sFolder, "a.JFL")
        Dim source As New DesktopExternalDataSource
        source.SetDataSourceSetting("K-Integration", sFolder)
        ' The header line has no _CLASS or _FOID, so the load skips it.
        File.WriteAllLines(sJFL, {"{Company:""C"", Name:""N""},", "{_CLASS:""Valve"",_FOID:""7"",_GEOM:""POINT(1 2)"",Size:""10""},"})
        source.LoadExternalDBFromJFL("data.db", sJFL)
        ' Spaces around the colon are accepted by both field patterns, and the new Make field must
        ' become a new column because the table cache starts empty on each load.
        File.WriteAllLines(sJFL, {"{_CLASS:""Valve"", _FOID : ""7"",_GEOM:""POINT(1 2)"",Size:""12"",Make:""Acme""}"})

        source.LoadExternalDBFromJFL("data.db", sJFL)

        Using con As New SqliteConnection("Data Source=" & Path.Combine(sFolder, "data.db"))
            con.Open()
            Dim cmd As SqliteCommand = con.CreateCommand()
            ' With no GROUP BY, SQLite takes the bare columns from a row of the aggregate;
            ' delete-then-insert leaves one row, so they are that row's values.
            cmd.CommandText = "SELECT _FOID, Size, Make, count(*) FROM Valve"
            Using rdr As SqliteDataReader = cmd.ExecuteReader()
                rdr.Read()
                Assert.Equal({"7", "12", "Acme", "1"}, Enumerable.Range(0, 4).Select(Function(i) rdr.GetString(i)).ToArray())
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub CreateAssignmentFromRequest_writes_a_header_and_the_requested_features()
        Dim sFolder As String = NewFolder()
        Dim sReq As String = Path.Combine(sFolder, "r.REQ")
        ' Only lines after the USER line that carry a _CLASS become features.
        File.WriteAllLines(sReq, {"{USER:""ann"",TASKNAME:""Valves""}", "{_CLASS:""Valve"",_FOID:""1""},", "{_CLASS:""Valve"",_FOID:""2""}"})
        Dim source As New DesktopExternalDataSource
        source.SetDataSourceSetting("IntegrationCompany", "Acme")
        Assert.Equal("Valves", source.GetSetting("TASKNAME", sReq))

        ' The header Name is the output file name without extension, Valves here.
        Dim iCount As Integer = source.CreateAssignmentFromRequest(sReq, Path.Combine(sFolder, "Valves.JFL"), "ann")

        Assert.Equal(2, iCount)
        Dim lines() As String = File.ReadAllLines(Path.Combine(sFolder, "Valves.JFL"))
        ' Only the start is compared, since DateCreated and TimeCreated come from the clock.
        Assert.StartsWith("{Company:""Acme"", Name:""Valves"",User:""ann"",DateCreated:""", lines(0))
        Assert.Equal({"{_CLASS:""Valve"",_FOID:""1""},", "{_CLASS:""Valve"",_FOID:""2""}"}, lines.Skip(1).ToArray())
    End Sub

    <Fact>
    Public Sub AnyMapsToConvert_zips_each_waiting_map_and_says_when_none_waits()
        Dim sMaps As String = Path.Combine(GetTempFolder(), "maps")
        ' The maps folder is shared, so it is removed first to make the missing-folder case return
        ' "".
        If Directory.Exists(sMaps) Then Directory.Delete(sMaps, True)
        Assert.Equal("", (New DesktopExternalDataSource).AnyMapsToConvert())
        Directory.CreateDirectory(sMaps)
        ' No Roads.STY is written, so conversion runs with a style path that does not exist.
        File.WriteAllLines(Path.Combine(sMaps, "Roads.JFL"), {"{_CLASS:""Road"",_FOID:""1"",_GEOM:""LINESTRING(2000 2000,2050 2050)""}"})

        Dim sFolder As String = (New DesktopExternalDataSource).AnyMapsToConvert()

        ' The two paths are joined differently, so both are normalised first.
        Assert.Equal(Path.GetFullPath(sMaps), Path.GetFullPath(sFolder))
        ' The JFL and its working folder are deleted, leaving only the zip.
        Assert.Equal({"Roads.zip"}, Directory.GetFileSystemEntries(sMaps).Select(Function(f) Path.GetFileName(f)).ToArray())
        Using zip As ZipArchive = ZipFile.OpenRead(Path.Combine(sMaps, "Roads.zip"))
            Assert.Equal({"Roads.BAG", "Roads.GRP"}, zip.Entries.Select(Function(e) e.FullName).OrderBy(Function(n) n).ToArray())
        End Using
    End Sub

End Class
