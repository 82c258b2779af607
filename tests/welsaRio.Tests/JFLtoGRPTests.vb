''' <summary>
''' Drives JFLtoGRP through a helper that writes a JFL and an optional style file, converts into an
''' out subfolder and returns the GRP path; the written BAG, GRP, COL and LAY files are then read
''' back with the MapFiles readers. The tests cover a full conversion, reuse of one instance,
''' splitting into folders, rebuilding groups from tiles on disk, and the rules that place entities
''' in tiles.
''' </summary>
Public Class JFLtoGRPTests

    Private Function Convert(sFolder As String, jfl() As String, style() As String, Optional progress As List(Of Integer) = Nothing, Optional conv As JFLtoGRP = Nothing) As String
        Dim sJFL As String = Path.Combine(sFolder, "in.jfl")
        Dim sStyle As String = Path.Combine(sFolder, "in.sty")
        File.WriteAllLines(sJFL, jfl)
        ' With style Nothing the path is still passed, which is how the last test runs without a
        ' style file.
        If style IsNot Nothing Then File.WriteAllLines(sStyle, style)
        Dim sGRP As String = Path.Combine(sFolder, "out", "MAP.GRP")
        If conv Is Nothing Then conv = New JFLtoGRP
        If progress IsNot Nothing Then AddHandler conv.eProgress, Sub(i) progress.Add(i)
        conv.ConvertJFLtoGRP(sJFL, sGRP, sStyle)
        Return sGRP
    End Function

    <Fact>
    Public Sub ConvertJFLtoGRP_writes_tiles_group_bag_colours_and_attributes()
        Dim progress As New List(Of Integer)

        Dim sGRP As String = Convert(NewFolder(), {
            "{Company:""C"", Name:""N""},",
            "{_CLASS:""Parcel"",_FOID:""1"",_GEOM:""POLYGON((2000 2000,2100 2000,2100 2100,2000 2100,2000 2000))"",Kind:""A"",Label:""P1""},",
            "{_CLASS:""Pipe"",_FOID:""2"",_GEOM:""LINESTRING(2000 2000,2050 2050)"",Kind:""B"",Label:""L1""},",
            "{_CLASS:""Valve"",_FOID:""3"",_GEOM:""POINT(2010 2010)"",Kind:""A"",Label:""V1""},",
            "{_CLASS:""TEXT"",_FOID:""4"",_GEOM:""POINT(2020 2020)"",TextStr:""Hello"",TextHeight:""2""}"},
            {"STYLEFIELD:""Kind""", "GRID:""A,Red,Filled,Wide,Square""", "GRID:""B,Blue,Empty,Standard,Dot""",
             "ANNOFIELDS:""Label""", "ATTRIBFIELDS:""_FOID,Kind"""}, progress)

        Assert.Contains(100, progress)
        Dim bag = ReadBag(Path.ChangeExtension(sGRP, ".BAG"))
        ' Polylines go to the L tile and annotations to the T tile of the same cell name.
        Assert.Equal({"0001000010L.PMM", "0001000010T.PMM"}, bag.Keys.OrderBy(Function(k) k).ToArray())
        ' Tiles are kept only inside the BAG, none beside the GRP.
        Assert.Empty(Directory.GetFiles(Path.GetDirectoryName(sGRP), "*.PMM"))
        ' All three geometries are read back as polylines in input order; the values are their
        ' node counts.
        Assert.Equal({"6", "2", "1"}, ReadEntities(bag("0001000010L.PMM")).Select(Function(e) e.Item2).ToArray())
        ' In input order: each feature's ANNOFIELDS Label, then the TEXT feature's TextStr.
        Assert.Equal({"P1", "L1", "V1", "Hello"}, ReadEntities(bag("0001000010T.PMM")).Select(Function(e) e.Item2).ToArray())

        Dim grp = ReadGroup(sGRP)
        ' The first record, with an empty name, covers the whole group; one record follows for
        ' each tile.
        Assert.Equal({"", "0001000010L.PMM", "0001000010T.PMM"}, grp.Select(Function(g) g.sName).ToArray())
        For Each g In grp
            Assert.True(g.dptMin.dX <= 2000 And g.dptMin.dY <= 2000 And g.dptMax.dX >= 2050 And g.dptMax.dY >= 2050)
        Next
        ' The group's maximum X comes from the parcel corner at 2100, beyond the pipe's 2050.
        Assert.Equal(2100.0, grp(0).dptMax.dX)

        ' Each GRID entry gives one COL line in order: Filled gives 1 and Red 255,0,0; Empty gives
        ' 0 and Blue 0,0,255.
        Assert.Equal({"1,255,0,0,2,2", "0,0,0,255,3,1"}, File.ReadAllLines(Path.ChangeExtension(sGRP, ".COL")))
        Dim lay() As String = File.ReadAllLines(Path.ChangeExtension(sGRP, ".LAY"))
        ' A header names the ATTRIBFIELDS, then each non-TEXT feature gets a row of their values;
        ' the TEXT feature gets none.
        Assert.Equal({"***,64,_FOID,Kind", "1,A,", "2,B,", "3,A,"}, lay.Select(Function(l) l.TrimEnd()).ToArray())
        ' Every LAY line is padded to 62 characters, so rows are trimmed before comparing.
        Assert.All(lay, Sub(l) Assert.Equal(62, l.Length))
    End Sub

    <Fact>
    Public Sub A_second_conversion_on_the_same_instance_opens_its_tiles_and_styles_anew()
        Dim sFolder As String = NewFolder()
        Dim conv As New JFLtoGRP
        Dim jfl() As String = {"{_CLASS:""Pipe"",_FOID:""1"",_GEOM:""LINESTRING(2000 2000,2050 2050)"",Kind:""C""}"}
        ' Kind C has no entry in this first style file.
        Convert(sFolder, jfl, {"STYLEFIELD:""Kind""", "GRID:""A,Red,Filled,Wide,Square""", "GRID:""B,Blue,Empty,Standard,Dot"""}, conv:=conv)

        ' Here C is the second GRID entry, so index 2 can only come from a style table read afresh
        ' from this file.
        Dim sGRP As String = Convert(sFolder, jfl, {"STYLEFIELD:""Kind""", "GRID:""B,Blue,Empty,Standard,Dot""", "GRID:""C,Red,Filled,Wide,Square"""}, conv:=conv)

        ' The first entity's style index follows the 41-byte tile header and 13 bytes of its header.
        Assert.Equal(CByte(2), ReadBag(Path.ChangeExtension(sGRP, ".BAG"))("0001000010L.PMM")(54))
    End Sub

    <Fact>
    Public Sub Split_writes_a_group_per_folder_and_a_group_of_groups()
        Dim sFolder As String = NewFolder()
        Dim sGRP As String = Convert(sFolder, {
            "{_CLASS:""Pipe"",_FOID:""1"",_GEOM:""LINESTRING(2000 2000,2050 2050)""}",
            "{_CLASS:""Pipe"",_FOID:""2"",_GEOM:""LINESTRING(300000 300000,300050 300050)""}"}, {"SPLIT:""1"""})
        Dim sOut As String = Path.GetDirectoryName(sGRP)

        For Each sPart In {"000000", "015015"}
            Dim grp = ReadGroup(Path.Combine(sOut, sPart, sPart & ".GRP"))
            ' Each folder group has its own group record plus one tile record, and its BAG holds
            ' that one tile.
            Assert.Equal(2, grp.Count)
            Assert.Single(ReadBag(Path.Combine(sOut, sPart, sPart & ".BAG")))
        Next

        ' A fresh instance builds the group of groups, so it works from the folder GRPs on disk
        ' alone.
        Dim sGroupOfGroups As String = (New JFLtoGRP).ReBuildMMGroupOfGroups(sOut)
        Dim top = ReadGroup(sGroupOfGroups)
        Assert.Equal({"000000.GRP", "015015.GRP"}, top.Skip(1).Select(Function(g) g.sName).OrderBy(Function(n) n).ToArray())
        ' Each folder record has type 6, and the first record spans both folders, from X 2000 to Y
        ' 300050.
        Assert.All(top.Skip(1), Sub(g) Assert.Equal(CByte(6), g.GRPtype))
        Assert.Equal(2000.0, top(0).dptMin.dX)
        Assert.Equal(300050.0, top(0).dptMax.dY)
    End Sub

    <Fact>
    Public Sub ReBuildMMGroup_and_CreateGroupBag_take_tiles_whatever_their_case()
        Dim sFolder As String = NewFolder()
        Dim i As Integer = 0
        ' Mixed-case names check that tiles are found and kept as written.
        For Each sName In {"0001000010l.pmm", "0001000011T.PMM"}
            Using bw As New BinaryWriter(File.Create(Path.Combine(sFolder, sName)))
                Dim header As New JFLtoGRP.mmFileHeader
                ' Each tile is only a header; its extents shift by i so the group extent can be
                ' traced.
                header.mmMin.dX = 2000 + i
                header.mmMax.dX = 2100 + i
                header.write(bw)
            End Using
            i += 1
        Next
        Dim conv As New JFLtoGRP
        Dim sGRP As String = Path.Combine(sFolder, "MAP.GRP")

        conv.ReBuildMMGroup(sGRP)
        conv.CreateGroupBag(Path.Combine(sFolder, "MAP.BAG"), False)

        Assert.Equal({"", "0001000010l.pmm", "0001000011T.PMM"}, ReadGroup(sGRP).Select(Function(g) g.sName).ToArray())
        ' 2101 is the larger of the tile maxima 2100 and 2101.
        Assert.Equal(2101.0, ReadGroup(sGRP)(0).dptMax.dX)
        Assert.Equal(2, conv.GetBagContentFileCount(sGRP))
        Dim bag = ReadBag(Path.Combine(sFolder, "MAP.BAG"))
        ' A BAG entry is the tile file's bytes unchanged.
        Assert.Equal(File.ReadAllBytes(Path.Combine(sFolder, "0001000010l.pmm")), bag("0001000010l.pmm"))
    End Sub

    <Fact>
    Public Sub Entity_rules_pick_cells_split_segments_and_lines_and_skip_what_is_out_of_range()
        Dim sFolder As String = NewFolder()
        Dim sGRP As String = Convert(sFolder, {
            "{_CLASS:""Area"",_FOID:""1"",_GEOM:""POLYGON((2000 2000,3500 2000,3500 3500,2000 3500,2000 2000))""}",
            "{_CLASS:""Pipe"",_FOID:""2"",_GEOM:""LINESTRING(2000 2000,3000 2100)""}",
            "{_CLASS:""TEXT"",_FOID:""3"",_GEOM:""POINT(2020 2020)"",TEXTSTR:""One\PTwo""}",
            "{_CLASS:""Valve"",_FOID:""4"",_GEOM:""POINT(1000 2000)""}",
            "{_CLASS:""Pipe"",_FOID:""5"",_GEOM:""LINESTRING(2000 2000,12000 2000)""}"}, Nothing)

        Dim bag = ReadBag(Path.ChangeExtension(sGRP, ".BAG"))
        Assert.Equal({"00000000L.PMM", "0001000010T.PMM", "00020002L.PMM"}, bag.Keys.OrderBy(Function(k) k).ToArray())
        ' The long pipe is the only entity in 00020002L.PMM.
        Assert.Equal("5", ReadEntities(bag("00020002L.PMM")).Single().Item2)
        Assert.Equal({"One", "Two"}, ReadEntities(bag("0001000010T.PMM")).Select(Function(e) e.Item2).ToArray())
        ' Without a style file, neither COL nor LAY is written.
        Assert.False(File.Exists(Path.ChangeExtension(sGRP, ".COL")))
        Assert.False(File.Exists(Path.ChangeExtension(sGRP, ".LAY")))
    End Sub

End Class
