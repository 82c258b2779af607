' Converts a JFL file into tiled binary PMM files, indexes them in a GRP file, and packs them into
' a BAG archive. Each JFL line carries JSON-style fields with WKT geometry. ConvertJFLtoGRP drives
' the work: LoadStyleConfig sets the style, annotation, attribute, cell-size and split options,
' then each feature goes to mmWritePolyline or mmWriteText. Those pick a tile through
' OpenNewOutputFile and append an entity after the tile's header. The open tile lives in _fin, _sw
' and _br, which share one stream, and _scurrFileNum/_scurrFileType decide when it is reopened, so
' every write must follow OpenNewOutputFile. After all features are written, ReBuildMMGroup reads
' each tile header into the GRP, and only then does CreateGroupBag copy and delete the tiles.
Imports System.IO
Public Class JFLtoGRP

    Private _sExportFolder As String
    ''' <summary>
    ''' Plain X/Y pair; write emits 16 bytes, X then Y as doubles.
    ''' </summary>
    Public Class dPoint
        Public dX As Double
        Public dY As Double

        Sub write(sw As BinaryWriter)
            sw.Write(dX)
            sw.Write(dY)
        End Sub
    End Class

    ''' <summary>
    ''' Node offset of 4 bytes, two 16-bit integers, holding coordinate deltas in hundredths as
    ''' filled in by mmWritePolyline.
    ''' </summary>
    Private Class cpt2d
        Public x As Short
        Public y As Short

        Sub write(sw As BinaryWriter)
            sw.Write(x)
            sw.Write(y)
        End Sub
    End Class

    ''' <summary>
    ''' Text record body of 20 bytes (two doubles and two shorts), which is why mmWriteText sets
    ''' ilen to the text length plus 20.
    ''' </summary>
    Private Class mmText_type
        Public Position As New dPoint
        Public iHgt As Short
        Public iOrien As Short
        Sub write(sw As BinaryWriter)
            sw.Write(Position.dX)
            sw.Write(Position.dY)
            sw.Write(iHgt)
            sw.Write(iOrien)
        End Sub
    End Class

    Private Class mmArea_type
        Public min As dPT
        Public max As dPT
        Public PolygonCount As Short
    End Class

    ''' <summary>
    ''' Base tile width in coordinate units; LoadStyleConfig resets it to 200 and raises any
    ''' CELLSIZE value below 200 to 200.
    ''' </summary>
    Private DEFCELLSIZE As Double = 200
    ''' <summary>
    ''' Key of the tile now open, as file number and type letter; OpenNewOutputFile reopens only
    ''' when either one changes.
    ''' </summary>
    Private _scurrFileNum As String = ""
    Private _scurrFileType As String = ""
    ''' <summary>
    ''' _sw, _br and _fin wrap the same FileStream, so reading the header with _br moves the
    ''' position _sw writes at.
    ''' </summary>
    Private _sw As BinaryWriter
    Private _br As BinaryReader
    Private _fin As FileStream
    ''' <summary>
    ''' Writer for the .LAY file; it stays Nothing when no attribute fields are configured, which
    ''' makes DoFeatureAttributes do nothing.
    ''' </summary>
    Private _srLAY As StreamWriter = Nothing
    ''' <summary>
    ''' Template header whose version is copied into each new tile.
    ''' </summary>
    Private _mmFileHeader As New mmFileHeader
    Private _sStyleAttribute As String
    ''' <summary>
    ''' Style values in GRID order; FindStyleInx returns 1-based positions into this list.
    ''' </summary>
    Private _sStyleValues As New List(Of String)
    Private _sAnnoFields As String
    Private _sAttribFields As String
    Private _sAnnoHeight As String
    Private _sCellSize As String
    Private _bSplitIntoFolders As Boolean = False
    ''' <summary>
    ''' Width of a LAY record in characters: 64, or 128 when three or more attribute fields are
    ''' configured.
    ''' </summary>
    Private _iFixedAttribLength As Integer = 64
    ''' <summary>
    ''' Running number written as ID2 of each polygon, line and point entity; each such entity gets
    ''' at most one LAY line, written just before it, so LAY records follow entity order.
    ''' </summary>
    Private _iEntNumber As Integer = 0

    ''' <summary>
    ''' Tile header of 41 bytes at offset 0: version byte, min X/Y, max X/Y and cell size. The
    ''' writers rewrite it in place after each entity to widen the extents.
    ''' </summary>
    Public Class mmFileHeader
        Public version As Byte
        Public mmMin As New dPoint
        Public mmMax As New dPoint
        Public dCellSize As Double

        Sub write(sw As BinaryWriter)
            sw.Write(version)
            sw.Write(mmMin.dX)
            sw.Write(mmMin.dY)
            sw.Write(mmMax.dX)
            sw.Write(mmMax.dY)
            sw.Write(dCellSize)
        End Sub

        Sub read(br As BinaryReader)
            version = br.ReadByte
            mmMin.dX = br.ReadDouble
            mmMin.dY = br.ReadDouble
            mmMax.dX = br.ReadDouble
            mmMax.dY = br.ReadDouble
            dCellSize = br.ReadDouble
        End Sub
    End Class

    ''' <summary>
    ''' Entity header of 14 bytes written before each entity body; this class sets mmEntityType to 2
    ''' for node lists and 3 for text.
    ''' </summary>
    Public Class mmEntityHeader
        Public mmEntityType As Byte
        Public ID1 As Integer
        Public ID2 As Integer
        Public ilen As Short
        Public inxTheme As Byte
        Public inxFeatureCode As Byte
        Public inxMake As Byte
        Sub write(sw As BinaryWriter)
            sw.Write(mmEntityType)
            sw.Write(ID1)
            sw.Write(ID2)
            sw.Write(ilen)
            sw.Write(inxTheme)
            sw.Write(inxFeatureCode)
            sw.Write(inxMake)
        End Sub
    End Class

    ''' <summary>
    ''' Reads an area header of 34 bytes: four extent doubles followed by a 16-bit polygon count.
    ''' </summary>
    Public Class mmAreaHeader
        Public entMin As New dPoint
        Public entMax As New dPoint
        Public PolygonCnt As Short
        Public Sub New(br As BinaryReader)
            entMin = New dPoint
            entMax = New dPoint
            entMin.dX = br.ReadDouble
            entMin.dY = br.ReadDouble
            entMax.dX = br.ReadDouble
            entMax.dY = br.ReadDouble
            PolygonCnt = br.ReadInt16
        End Sub
    End Class

    ''' <summary>
    ''' Reads a 16-byte index entry made of four 32-bit integers.
    ''' </summary>
    Public Class mmAreaSegmentInx
        Public ID1 As Integer
        Public ID2 As Integer
        Public fpos As Integer
        Public FileNum As Integer
        Sub New(br As BinaryReader)
            ID1 = br.ReadInt32
            ID2 = br.ReadInt32
            fpos = br.ReadInt32
            FileNum = br.ReadInt32
        End Sub
    End Class

    ''' <summary>
    ''' Node count written as a 16-bit value straight after the entity header; mmWritePolyline
    ''' rewrites it in place when long segments add nodes.
    ''' </summary>
    Private Class mmLine_type
        Public NumNodes As Short

        Sub write(sw As BinaryWriter)
            sw.Write(NumNodes)
        End Sub

    End Class

    Public Class mmDrawingStyle
        Public bForceFill As Boolean
        Public cColor As Color
        Public iSym As Integer
        Public iLineStyle As Integer
    End Class

    ''' <summary>
    ''' Raised with the whole-number percentage of the JFL file read so far.
    ''' </summary>
    Public Delegate Sub eProgressEventHandler(ByVal iPC As Integer)
    Public Event eProgress As eProgressEventHandler

    ''' <summary>
    ''' Returns the mean of the points rather than the box centre, and sets dSize to the larger side
    ''' of their bounding box. Example: (0,0), (10,0), (10,4) give centre (6.667, 1.333) and dSize
    ''' 10. The list must hold at least one point.
    ''' </summary>
    Private Function CalcCentre(pts As List(Of dPT3d), ByRef dSize As Double) As dPoint
        Dim i As Integer
        Dim dMX, dMY As Double
        Dim cpt As New dPoint
        Dim cmin As New dPoint
        cmin.dX = pts(0).X
        cmin.dY = pts(0).Y
        Dim cmax As New dPoint
        cmax.dX = pts(0).X
        cmax.dY = pts(0).Y
        dMX = 0
        dMY = 0
        For i = 0 To pts.Count - 1
            dMX += pts(i).X
            dMY += pts(i).Y
            If pts(i).X < cmin.dX Then cmin.dX = pts(i).X
            If pts(i).X > cmax.dX Then cmax.dX = pts(i).X
            If pts(i).Y < cmin.dY Then cmin.dY = pts(i).Y
            If pts(i).Y > cmax.dY Then cmax.dY = pts(i).Y
        Next
        dSize = Math.Max(cmax.dX - cmin.dX, cmax.dY - cmin.dY)
        cpt.dX = dMX / pts.Count
        cpt.dY = dMY / pts.Count
        CalcCentre = cpt
    End Function

    ''' <summary>
    ''' Opens or creates the tile ExportFolder\[SubTile\]FileNumType.PMM, making its folder first,
    ''' and attaches a writer and a reader to the one stream; an existing tile is opened as it is,
    ''' so new entities are appended to it.
    ''' </summary>
    Private Function OpenFileNum(sFileNum As String, sSubTile As String, strFileType As String) As Integer
        Dim imcRet As Integer
        Dim sPMMFile As String
        If _bSplitIntoFolders = False Then
            sPMMFile = _sExportFolder & "\" & sFileNum & strFileType & ".PMM"
        Else
            sPMMFile = _sExportFolder & "\" & sSubTile & "\" & sFileNum & strFileType & ".PMM"
        End If
        Directory.CreateDirectory(Path.GetDirectoryName(sPMMFile))
        _fin = New FileStream(sPMMFile, FileMode.OpenOrCreate, FileAccess.ReadWrite, FileShare.ReadWrite)
        _sw = New BinaryWriter(_fin)
        _br = New BinaryReader(_fin)
        Return imcRet
    End Function

    Private Sub OpenNewOutputFile(cpt As dPoint, strType As String, Optional CellSize As Double = 0, Optional eSize As Double = 0)
        Dim sNewFileNum, sNewNumX, sNewNumY, sSubTile As String
        ' Entities larger than a cell go into coarser tiles: over 5 cells the cell grows 20-fold,
        ' over 1 cell 5-fold. Example: a 1500-unit line with 200 cells exceeds 1000, so it uses a
        ' 4000 cell.
        If CellSize = 0 Then
            CellSize = DEFCELLSIZE
        End If
        If eSize > CellSize * 5 Then
            CellSize *= 20
        Else
            If eSize > CellSize Then
                CellSize *= 5
            End If
        End If
        ' Digits per axis shrink as cells grow: 5 digits up to 999, 4 up to 9999, 3 beyond.
        Dim xsize As Integer = 5
        If CellSize > 9999 Then
            xsize = 3
        Else
            If CellSize > 999 Then xsize = 4
        End If
        Dim zs As String = New String("0"c, xsize)
        ' Int floors the cell index. Example: cell 200 and centre (523456.7, 181234.5) give 2617
        ' and 906, so file number 0261700906 and sub-tile 026009 from the first three digits of
        ' each.
        sNewNumX = Int(cpt.dX / CellSize).ToString(zs)
        sNewNumY = Int(cpt.dY / CellSize).ToString(zs)
        sNewFileNum = sNewNumX & sNewNumY
        sSubTile = sNewNumX.Substring(0, 3) & sNewNumY.Substring(0, 3)
        ' Same tile and type: keep writing to the open file.
        If sNewFileNum = _scurrFileNum And strType = _scurrFileType Then Exit Sub
        _scurrFileNum = sNewFileNum
        _scurrFileType = strType
        ' The previous tile's writer, reader and stream are all released before the next tile is
        ' opened.
        If Not IsNothing(_sw) Then
            _sw.Close()
            _sw = Nothing
        End If
        If Not IsNothing(_br) Then
            _br.Close()
            _br = Nothing
        End If
        If Not IsNothing(_fin) Then
            _fin.Close()
            _fin = Nothing
        End If
        OpenFileNum(_scurrFileNum, sSubTile, strType)
        ' A new empty tile gets a header whose extents start at the entity's centre point and
        ' whose cell size is the possibly enlarged one; the writers widen it later.
        If _sw.BaseStream.Length = 0 Then
            Dim mmnew As New mmFileHeader
            mmnew.version = _mmFileHeader.version
            mmnew.dCellSize = CellSize
            mmnew.mmMin = cpt
            mmnew.mmMax = cpt
            mmnew.write(_sw)
        End If
        ' Writes always append at the end of the tile.
        _sw.Seek(0, SeekOrigin.End)
    End Sub

    ''' <summary>
    ''' Returns the 1-based position of the value in _sStyleValues, which matches its line in the
    ''' COL file. An unknown value yields the last position and an empty list yields 0. Example:
    ''' with A, B, C, 'B' gives 2 and 'Z' gives 3. The result is stored in a Byte, so it must stay
    ''' within 0 to 255.
    ''' </summary>
    Private Function FindStyleInx(sStyleValue As String) As Integer
        Dim iC As Integer = 1
        For Each s1 As String In _sStyleValues
            If sStyleValue = s1 Then Return iC
            iC += 1
        Next
        Return iC - 1
    End Function

    ''' <summary>
    ''' Appends one text entity to the T tile holding the point, then widens and rewrites that
    ''' tile's header.
    ''' </summary>
    Private Sub mmWriteText(pt As dPT3d, strText As String, dHgt As Double, dOrien As Double)
        Dim mmHeader As New mmFileHeader
        Dim mmEntity As New mmEntityHeader
        Dim mmText As New mmText_type
        Dim dpttext As New dPoint
        dpttext.dX = pt.X
        dpttext.dY = pt.Y
        OpenNewOutputFile(dpttext, "T")
        ' The header is read from offset 0 through the shared stream, so the writer position is
        ' saved and restored around the read.
        Dim currpos As Integer = _sw.BaseStream.Position
        _br.BaseStream.Position = 0
        mmHeader.read(_br)
        _sw.Seek(currpos, SeekOrigin.Begin)
        mmEntity.ID1 = 0
        mmEntity.ID2 = 0
        mmEntity.inxFeatureCode = 0
        mmEntity.inxMake = 0
        mmEntity.inxTheme = 0
        ' Type 3 is text; ilen counts the 20-byte text record plus one byte per character.
        mmEntity.mmEntityType = 3
        mmEntity.ilen = strText.Length + 20
        mmEntity.write(_sw)

        mmText.Position.dX = pt.X
        mmText.Position.dY = pt.Y
        ' Height is stored in tenths and truncated, so 2.35 becomes 23; the asDegs value is
        ' likewise scaled by 10 into a 16-bit field.
        mmText.iHgt = Int(dHgt * 10)
        mmText.iOrien = asDegs(dOrien) * 10
        mmText.write(_sw)
        ' ASCII gives one byte per character, which keeps ilen accurate; characters outside ASCII
        ' become '?'.
        Dim bytes() As Byte = System.Text.Encoding.ASCII.GetBytes(strText)
        _sw.Write(bytes)

        If dpttext.dX < mmHeader.mmMin.dX Then mmHeader.mmMin.dX = dpttext.dX
        If dpttext.dY < mmHeader.mmMin.dY Then mmHeader.mmMin.dY = dpttext.dY
        If dpttext.dX > mmHeader.mmMax.dX Then mmHeader.mmMax.dX = dpttext.dX
        If dpttext.dY > mmHeader.mmMax.dY Then mmHeader.mmMax.dY = dpttext.dY
        ' The header goes back to offset 0, and the writer returns to the end for the next entity.
        Dim imext As Long = _sw.BaseStream.Length
        _sw.Seek(0, SeekOrigin.Begin)
        mmHeader.write(_sw)
        _sw.Seek(imext, SeekOrigin.Begin)
    End Sub

    ''' <summary>
    ''' Thins a node list until it has at most 32000 nodes, so the count fits the 16-bit NumNodes.
    ''' Each pass removes every fifth node walking back from the second-to-last, keeping the first
    ''' and last; walking downward keeps the indexes still to visit valid. Example: 40000 nodes lose
    ''' indexes 39998, 39993 … 3, which is 8000 nodes, leaving exactly 32000.
    ''' </summary>
    Private Sub GeneraliseNodeList(pts As List(Of dPT3d))
        Dim j1 As Integer = 0
        Dim iStep As Integer = 5
        While pts.Count > 32000
            j1 = pts.Count - 2
            While j1 > 0
                pts.RemoveAt(j1)
                j1 -= iStep
            End While
        End While

    End Sub

    ''' <summary>
    ''' Writes a node-list entity to the L tile chosen from the points' mean and extent: the first
    ''' node as full doubles, each later node as a 16-bit offset in hundredths. Closing appends the
    ''' first point to the caller's own list.
    ''' </summary>
    Private Function mmWritePolyline(pts As List(Of dPT3d), sStyleValue As String, bClose As Boolean) As Long
        Dim i1 As Integer
        Dim c1 As New cpt2d
        Dim mmHeader As New mmFileHeader
        If bClose Then pts.Add(pts.First) ' connect end points
        Dim mdSize As Double = 0
        Dim dcPt As dPoint = CalcCentre(pts, mdSize)
        OpenNewOutputFile(dcPt, "L", , mdSize)
        Dim currpos As Long = _sw.BaseStream.Position
        _br.BaseStream.Position = 0
        mmHeader.read(_br)
        _sw.Seek(currpos, SeekOrigin.Begin)

        Dim mmEntity As New mmEntityHeader
        mmEntity.ID1 = 0
        ' ID2 numbers the entity; the theme is fixed at FF hex and the make index defaults to 2
        ' unless a style value is given.
        mmEntity.ID2 = _iEntNumber
        mmEntity.ilen = 0
        mmEntity.inxFeatureCode = 0
        mmEntity.inxTheme = &HFF
        mmEntity.inxMake = 2
        If sStyleValue <> "" Then
            mmEntity.inxMake = FindStyleInx(sStyleValue)
        End If
        mmEntity.mmEntityType = 2
        mmEntity.write(_sw)
        ' Thinning runs after the entity header is written and before NumNodes is taken from the
        ' list.
        If pts.Count > 32000 Then GeneraliseNodeList(pts)

        Dim mmLine As New mmLine_type
        Dim ref_bytes As Integer
        mmLine.NumNodes = pts.Count
        ' The writer is at the end, so the stream length is the offset of the NumNodes field, kept
        ' so the count can be patched later.
        ref_bytes = _sw.BaseStream.Length
        mmLine.write(_sw)

        ' A For bound is evaluated once. Raising mmLine.NumNodes inside the loop adds no iterations;
        ' it only changes the stored count.
        For i1 = 0 To mmLine.NumNodes - 1
            'First node is full-sized

            If i1 = 0 Then
                Dim cpt As New dPoint
                cpt.dX = pts.First.X
                cpt.dY = pts.First.Y
                cpt.write(_sw)
            Else
                ' Deltas under 320 fit a Short once scaled by 100, since the largest is 32000.
                ' Example: a step of (12.34, -3.2) is stored as (1234, -320).
                If Math.Abs(pts(i1).X - pts(i1 - 1).X) < 320 And Math.Abs(pts(i1).Y - pts(i1 - 1).Y) < 320 Then

                    c1.x = (pts(i1).X - pts(i1 - 1).X) * 100
                    c1.y = (pts(i1).Y - pts(i1 - 1).Y) * 100
                    c1.write(_sw)

                Else
                    ' A longer jump is split into steps of exactly 320 along the dominant axis,
                    ' with the other axis scaled in proportion and rounded to a whole unit.
                    Dim dFullDX, dFullDY As Double
                    Dim lFullDX, lFullDY As Long
                    Dim cptOld As New dPoint
                    Dim cptNew As New dPoint

                    dFullDX = (pts(i1).X - pts(i1 - 1).X)
                    dFullDY = (pts(i1).Y - pts(i1 - 1).Y)
                    If Math.Abs(dFullDX) > Math.Abs(dFullDY) Then
                        ' break DX into chunks of 320
                        lFullDX = 320 * (dFullDX / Math.Abs(dFullDX))
                        lFullDY = (lFullDX * (dFullDY / dFullDX))
                    Else
                        ' break DY into chunks of 320

                        lFullDY = 320 * (dFullDY / Math.Abs(dFullDY))
                        lFullDX = (lFullDY * (dFullDX / dFullDY))
                    End If
                    ' issue n D entries for dx, then dy

                    cptOld.dX = pts(i1 - 1).X
                    cptOld.dY = pts(i1 - 1).Y
                    Dim iNodeCount As Long = mmLine.NumNodes
                    ' Example: dx 1000 and dy 250 give steps of (320, 80). The loop writes three
                    ' of them as (32000, 8000), leaving (40, 10) for the final offset (4000, 1000)
                    ' and raising the count by 3.
                    Do While Math.Abs(dFullDX) > 320 Or Math.Abs(dFullDY) > 320
                        cptNew.dX = cptOld.dX + lFullDX
                        cptNew.dY = cptOld.dY + lFullDY
                        c1.x = (cptNew.dX - cptOld.dX) * 100
                        c1.y = (cptNew.dY - cptOld.dY) * 100
                        c1.write(_sw)
                        cptOld.dX = cptNew.dX
                        cptOld.dY = cptNew.dY
                        dFullDX -= lFullDX
                        dFullDY -= lFullDY
                        iNodeCount += 1
                    Loop

                    ' The last offset is taken from the real end point minus the stepped position,
                    ' so rounding in the steps does not carry into later nodes.
                    c1.x = (pts(i1).X - cptOld.dX) * 100
                    c1.y = (pts(i1).Y - cptOld.dY) * 100
                    c1.write(_sw)
                    ' Inserted nodes raise the stored count, which is rewritten at ref_bytes
                    ' before the writer goes back to the end. iNodeCount starts from the current
                    ' count, so inserts from earlier segments accumulate.
                    mmLine.NumNodes = iNodeCount
                    Dim fin_bytes As Integer = _sw.BaseStream.Length
                    _sw.Seek(ref_bytes, SeekOrigin.Begin)
                    mmLine.write(_sw)
                    _sw.Seek(fin_bytes, SeekOrigin.Begin)

                End If
            End If

            ' Extents use the original nodes; inserted nodes lie on the segment between two of
            ' them, so they add nothing.
            If pts(i1).X < mmHeader.mmMin.dX Then mmHeader.mmMin.dX = pts(i1).X
            If pts(i1).Y < mmHeader.mmMin.dY Then mmHeader.mmMin.dY = pts(i1).Y
            If pts(i1).X > mmHeader.mmMax.dX Then mmHeader.mmMax.dX = pts(i1).X
            If pts(i1).Y > mmHeader.mmMax.dY Then mmHeader.mmMax.dY = pts(i1).Y

        Next
        Dim imext As Long = _sw.BaseStream.Length
        _sw.Seek(0, SeekOrigin.Begin)
        mmHeader.write(_sw)
        _sw.Seek(imext, SeekOrigin.Begin)
    End Function

    ''' <summary>
    ''' Appends one 96-byte entry for a file or group to a GRP file and widens the GRP's first
    ''' record, which holds the overall extents.
    ''' </summary>
    Public Sub AddGROUPInfo(sGRP As String, sPMP As String, minE As Double, minN As Double, maxE As Double, maxN As Double, itype As Integer)
        Dim groupfile As FileStream = New FileStream(sGRP, FileMode.OpenOrCreate, FileAccess.ReadWrite, FileShare.ReadWrite)
        Dim rbinGroup As BinaryReader = New BinaryReader(groupfile)
        Dim wbinGroup As BinaryWriter = New BinaryWriter(groupfile)
        Dim pmpgroupHDR As pmpGroup = New pmpGroup(rbinGroup)
        Dim grpEntry As pmpGroup = New pmpGroup
        ' An empty or short file fails the header read and is marked 99. A fresh header with
        ' inverted extents (min 9999999999, max -9999999999) is written, so the first entry sets
        ' them.
        If pmpgroupHDR.GRPtype = 99 Then
            pmpgroupHDR.dptMin.dX = 9999999999.0
            pmpgroupHDR.dptMin.dY = 9999999999.0
            pmpgroupHDR.dptMax.dX = -9999999999.0
            pmpgroupHDR.dptMax.dY = -9999999999.0
            pmpgroupHDR.GRPtype = 0
            pmpgroupHDR.sName = ""
            pmpgroupHDR.write(wbinGroup)
        End If
        ' Names are stored as UTF-16 in 40 bytes, so at most 20 characters survive; the two nulls
        ' mark the end when there is room.
        grpEntry.sName = sPMP & vbNullChar & vbNullChar
        grpEntry.dptMin.dX = minE
        grpEntry.dptMin.dY = minN
        grpEntry.dptMax.dX = maxE
        grpEntry.dptMax.dY = maxN
        grpEntry.GRPtype = itype
        ' Entries go after all existing records, while the header stays at offset 0.
        wbinGroup.Seek(0, SeekOrigin.End)
        grpEntry.write(wbinGroup)

        wbinGroup.Seek(0, SeekOrigin.Begin)
        ' The header extents grow to include the entry and are written back over the first record.
        If grpEntry.dptMin.dX < pmpgroupHDR.dptMin.dX Then pmpgroupHDR.dptMin.dX = grpEntry.dptMin.dX
        If grpEntry.dptMin.dY < pmpgroupHDR.dptMin.dY Then pmpgroupHDR.dptMin.dY = grpEntry.dptMin.dY
        If grpEntry.dptMax.dX > pmpgroupHDR.dptMax.dX Then pmpgroupHDR.dptMax.dX = grpEntry.dptMax.dX
        If grpEntry.dptMax.dY > pmpgroupHDR.dptMax.dY Then pmpgroupHDR.dptMax.dY = grpEntry.dptMax.dY

        pmpgroupHDR.write(wbinGroup)
        wbinGroup.Close()
        rbinGroup.Close()
        groupfile.Close()

    End Sub

    ''' <summary>
    ''' Recreates a GRP from the PMM tiles in its folder, reading each tile's 41-byte header for its
    ''' extents. Three passes add area, then line, then text tiles, so they are listed in that
    ''' order, each with type 5. The match is a substring test on the upper-cased full path.
    ''' </summary>
    Public Sub ReBuildMMGroup(sGRP As String)
        Dim fltyp As Integer

        Dim sFolder As String = Path.GetDirectoryName(sGRP)
        'Delete existing GRP file
        DeleteFile(sGRP)

        For fltyp = 1 To 3
            Dim files() As String = Directory.GetFiles(sFolder)
            For Each s1 As String In files

                Dim sUpper As String = s1.ToUpper()

                If (fltyp = 1 And sUpper.Contains("A.PMM")) Or (fltyp = 2 And sUpper.Contains("L.PMM")) Or (fltyp = 3 And sUpper.Contains("T.PMM")) Then

                    Dim fin1 As FileStream = New FileStream(s1, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
                    Dim br1 As BinaryReader = New BinaryReader(fin1)
                    Dim mm As New mmFileHeader
                    mm.read(br1)
                    br1.Close()
                    fin1.Close()
                    ' Files whose header max X is -1 are left out of the group.
                    If mm.mmMax.dX <> -1 Then
                        AddGROUPInfo(sGRP, Path.GetFileName(s1), mm.mmMin.dX, mm.mmMin.dY, mm.mmMax.dX, mm.mmMax.dY, 5)
                    End If
                End If
            Next
        Next

    End Sub

    ''' <summary>
    ''' Makes sure the GRP folder exists and removes the previous GRP, BAG, LAY and PMM output
    ''' there, plus PMM files under the temp vector folder. This keeps OpenFileNum's OpenOrCreate
    ''' from appending to stale tiles.
    ''' </summary>
    Private Sub ClearTargetFolder(sGRP As String)
        Directory.CreateDirectory(Path.GetDirectoryName(sGRP))
        DeleteFile(sGRP)
        DeleteFile(Path.ChangeExtension(sGRP, ".BAG"))
        DeleteFile(Path.ChangeExtension(sGRP, ".LAY"))
        DeleteFiles(Path.GetDirectoryName(sGRP), "*.PMM")
        DeleteFiles(GetTempFolder() & "\vector", "*.PMM")
    End Sub

    ''' <summary>
    ''' Turns a GRID entry into a COL line 'fill,R,G,B,symbol,line'. Field 1 names the colour,
    ''' 'Filled' in field 2 sets fill to 1, field 3 picks the line style and field 4 the symbol;
    ''' unknown names keep 1.
    ''' </summary>
    Private Function BuildRedrawStyleEntry(sGridData As String) As String
        Dim s1 As String = ""
        Dim cFillColor As Color
        Dim iLine As Integer = 1
        Dim iSym As Integer = 1
        Dim sLineStyle As String
        If getCSVField(2, sGridData, ",") = "Filled" Then
            s1 = "1,"
        Else
            s1 = "0,"
        End If
        cFillColor = GetColorFromName(getCSVField(1, sGridData, ","))
        s1 &= cFillColor.R & "," & cFillColor.G & "," & cFillColor.B & ","

        sLineStyle = getCSVField(3, sGridData, ",")
        Select Case sLineStyle
            Case "Standard"
                iLine = 1
            Case "Wide"
                iLine = 2
            Case "End Nodes"
                iLine = 3
            Case "VWide"
                iLine = 4
            Case "WideDashed"
                iLine = 5
            Case "VWideDashed"
                iLine = 6
            Case "WideAnno"
                iLine = 7
        End Select
        ' A name such as WideAnno12 carries its own number, giving line style 12.
        If sLineStyle.StartsWith("WideAnno") And sLineStyle.Length > 8 Then
            iLine = ToInt(sLineStyle.Replace("WideAnno", ""))
        End If

        sLineStyle = getCSVField(4, sGridData, ",")
        Select Case sLineStyle
            Case "Cone"
                iSym = 1
            Case "Square"
                iSym = 2
            Case "Dot"
                iSym = 3
            Case "Circle"
                iSym = 4
            Case "Diamond"
                iSym = 5
            Case "Triangle"
                iSym = 6
        End Select
        s1 &= iSym.ToString & "," & iLine.ToString
        BuildRedrawStyleEntry = s1
    End Function

    ''' <summary>
    ''' Resets every style option and deletes the old COL file, so a missing style file leaves the
    ''' defaults and no COL. Each line is searched for every key, so a later line overrides an
    ''' earlier one.
    ''' </summary>
    Private Sub LoadStyleConfig(sStyleFile As String, sCOLfile As String)

        _sStyleAttribute = ""
        _sAttribFields = ""
        _sAnnoFields = ""
        _bSplitIntoFolders = False
        _sStyleValues.Clear()
        _sAnnoHeight = ""
        DEFCELLSIZE = 200
        DeleteFile(sCOLfile)

        If Not System.IO.File.Exists(sStyleFile) Then Exit Sub
        Dim sDefLocal As List(Of String) = ReadAllLines(sStyleFile)
        Dim sColData As String = ""
        For Each s1 As String In sDefLocal
            Dim s2 As String = ExtractJSONfield("STYLEFIELD", s1)
            If s2 <> "" Then _sStyleAttribute = s2
            s2 = ExtractJSONfield("ANNOHEIGHT", s1)
            If s2 <> "" Then _sAnnoHeight = s2
            s2 = ExtractJSONfield("CELLSIZE", s1)
            If s2 <> "" Then
                DEFCELLSIZE = ToDouble(s2)
                If DEFCELLSIZE < 200 Then DEFCELLSIZE = 200
            End If
            s2 = ExtractJSONfield("SPLIT", s1)
            If s2 <> "" Then
                If s2 = "1" Then
                    _bSplitIntoFolders = True
                End If
            End If
            s2 = ExtractJSONfield("ANNOFIELDS", s1)
            If s2 <> "" Then _sAnnoFields = s2
            s2 = ExtractJSONfield("ATTRIBFIELDS", s1)
            If s2 <> "" Then _sAttribFields = s2
            ' '<Default>' is rewritten to 'Default' before the GRID value is taken.
            If s1.Contains("<Default>") Then s1 = s1.Replace("<Default>", "Default")
            s2 = ExtractJSONfield("GRID", s1)
            ' Grid entries with an empty colour are ignored, which keeps _sStyleValues and the COL
            ' lines in the same order.
            If s2 <> "" And getCSVField(1, s2, ",") <> "" Then
                ' Field 0 is the value FindStyleInx matches against; the whole entry builds the
                ' COL line.
                _sStyleValues.Add(getCSVField(0, s2, ","))
                sColData &= BuildRedrawStyleEntry(s2) & Environment.NewLine
            End If
        Next
        ' The COL file is written only when at least one GRID entry was kept.
        If sColData <> "" Then WriteCompleteFile(sCOLfile, sColData)
    End Sub

    ''' <summary>
    ''' Writes one text entity per non-empty annotation field, stacked upward from a start lowered
    ''' by half the stack height. Height comes from ANNOHEIGHT and falls back to 2 when it converts
    ''' to 0. Example: three fields at height 2 start at Y-3, then move to Y-0.6 and Y+1.8; an empty
    ''' field does not advance the line.
    ''' </summary>
    Private Sub DoFeatureAnnotate(ptToAnno As dPT3d, sJSON As String, sAnnoFields As String)
        ' A new point, so moving the text start leaves the caller's point alone.
        Dim ptTextStart As New dPT3d(ptToAnno.X, ptToAnno.Y, ptToAnno.Z)
        Dim dTextHeight As Double = ToDouble(_sAnnoHeight)
        If dTextHeight = 0 Then dTextHeight = 2
        Dim iFieldCount As Integer = getCharCount(sAnnoFields, ",") + 1
        If iFieldCount > 1 Then
            ptTextStart.Y -= (iFieldCount * dTextHeight) / 2
        End If

        For j1 = 0 To iFieldCount - 1
            Dim sAtt As String = getCSVField(j1, sAnnoFields, ",")
            Dim a1 As String = ExtractJSONfield(sAtt, sJSON)
            If a1 <> "" Then
                mmWriteText(ptTextStart, a1, dTextHeight, 0)
                ptTextStart.Y += dTextHeight * 1.2
            End If
        Next
    End Sub
    ' trim with space fillers
    Private Function FixStrLength(s As String, iLen As Integer) As String
        ' Cuts or pads with spaces to exactly iLen: 'abc' with 5 gives 'abc  ', and 'abcdef' gives
        ' 'abcde'.
        If s.Length > iLen Then
            s = s.Substring(0, iLen)
        End If
        If s.Length < iLen Then s &= New String(" "c, iLen - s.Length)
        FixStrLength = s
    End Function

    ''' <summary>
    ''' Writes one fixed-width LAY line per feature: each field's value followed by a comma, in
    ''' field order, empty for missing fields. Trimming to two less than the record width leaves
    ''' room for the line break.
    ''' </summary>
    Private Sub DoFeatureAttributes(sJSON As String, sFields As String)
        Dim sl As String = ""
        If _srLAY Is Nothing Then Exit Sub
        Dim iFieldCount As Integer = getCharCount(sFields, ",") + 1
        For j1 = 0 To iFieldCount - 1
            Dim sAtt As String = getCSVField(j1, sFields, ",")
            Dim a1 As String = ExtractJSONfield(sAtt, sJSON)
            sl &= a1 & ","
        Next
        ' Strips a 15-zero fraction, so '12.000000000000000' becomes '12'.
        sl = sl.Replace(".000000000000000", "")
        sl = FixStrLength(sl, _iFixedAttribLength - 2)
        _srLAY.WriteLine(sl)
    End Sub

    Private Sub WriteLAYHeader(sFields As String)
        ' The first LAY line holds '***', the record width and the field list without outer
        ' commas, e.g. '***,64,NAME,TYPE', padded to width.
        Dim s1 As String = "***," & _iFixedAttribLength.ToString() & "," & sFields.Trim(","c)
        s1 = FixStrLength(s1, _iFixedAttribLength - 2)
        _srLAY.WriteLine(s1)
    End Sub

    Private Sub FireProgress(iFPos As Integer, iFileLen As Integer)
        ' Example: position 5000 of 20000 raises 25.
        Dim iPC = iFPos / iFileLen * 100
        RaiseEvent eProgress(Int(iPC))
    End Sub

    ''' <summary>
    ''' Returns the point one text line below the start, measured against the rotation in radians:
    ''' at 0, Y drops by dHgt; at π/2, X grows by dHgt.
    ''' </summary>
    Private Function NewLineCalc(iLineJumps As Integer, dOrigPt As dPT3d, dHgt As Double, dRot As Double)
        Dim dXOffset As Double = -1 * Math.Sin(dRot) * dHgt
        Dim dYOffset As Double = Math.Cos(dRot) * dHgt
        Dim ncp As dPT3d = dOrigPt
        ncp.X -= dXOffset
        ncp.Y -= dYOffset
        Return ncp
    End Function

    Private Function isBagContent(sFile As String) As Boolean
        ' Only .PMM and .PMP files, in any letter case, go into a BAG.
        Select Case Path.GetExtension(sFile).ToUpper
            Case ".PMM"
                Return True
            Case ".PMP"
                Return True
            Case Else
                Return False
        End Select
    End Function

    ''' <summary>
    ''' Counts BAG content files in the BAG's folder; CreateGroupBag sizes its index from this
    ''' count.
    ''' </summary>
    Public Function GetBagContentFileCount(strBAGFile As String) As Integer
        Dim iCount As Integer = 0
        Dim files() As String = Directory.GetFiles(Path.GetDirectoryName(strBAGFile), "*.*")
        For Each s1 As String In files
            If isBagContent(s1) Then iCount += 1
        Next
        Return iCount
    End Function

    ''' <summary>
    ''' A 96-byte GRP record: 40-byte UTF-16 name, type byte, 7 filler bytes, then min X/Y and max
    ''' X/Y, each pair followed by an 8-byte zero. The reading constructor turns any read failure,
    ''' such as an empty file, into GRPtype 99.
    ''' </summary>
    Public Class pmpGroup
        Public sName As String
        Public GRPtype As Byte
        Public dptMin As New dPoint
        Public dptMax As New dPoint

        Public Sub New(br As BinaryReader)
            Try
                dptMin = New dPoint
                dptMax = New dPoint
                Dim db() As Byte = br.ReadBytes(40)
                sName = System.Text.Encoding.Unicode.GetString(db, 0, 40)
                Dim ix As Integer = sName.IndexOf(vbNullChar)
                If ix > -1 Then sName = sName.Substring(0, ix)
                GRPtype = br.ReadByte
                ' Skip the 7 filler bytes after the type.
                br.BaseStream.Seek(7, SeekOrigin.Current)
                dptMin.dX = br.ReadDouble
                dptMin.dY = br.ReadDouble
                ' Skip the 8-byte zero that follows each pair.
                br.BaseStream.Seek(8, SeekOrigin.Current)
                dptMax.dX = br.ReadDouble
                dptMax.dY = br.ReadDouble
                br.BaseStream.Seek(8, SeekOrigin.Current)
            Catch
                GRPtype = 99
            End Try

        End Sub

        Sub New()
            dptMin = New dPoint
            dptMax = New dPoint
        End Sub

        Sub write(sw As BinaryWriter)
            Dim db() As Byte = System.Text.Encoding.Unicode.GetBytes(sName)
            ' Pads with zero bytes or cuts to exactly 40 bytes, which is 20 UTF-16 units.
            ReDim Preserve db(39)
            Dim db2() As Byte = System.Text.Encoding.ASCII.GetBytes("       ")
            Dim dnot As Double = 0
            sw.Write(db)
            sw.Write(GRPtype)
            sw.Write(db2)
            sw.Write(dptMin.dX)
            sw.Write(dptMin.dY)
            sw.Write(dnot)
            sw.Write(dptMax.dX)
            sw.Write(dptMax.dY)
            sw.Write(dnot)

        End Sub
    End Class

    ''' <summary>
    ''' A 28-byte BAG index record: 20-byte ASCII name, then start offset and length as 32-bit
    ''' integers.
    ''' </summary>
    Public Class pmpBAG
        Public filename As String
        Public fStart As Integer
        Public fLen As Integer

        Public Sub New(br As BinaryReader)
            Dim db() As Byte = br.ReadBytes(20)
            filename = System.Text.Encoding.ASCII.GetString(db, 0, 20)
            Dim ix As Integer = filename.IndexOf(vbNullChar)
            ' The name ends at the first null, so the space padding after it is dropped.
            If ix > -1 Then filename = filename.Substring(0, ix)

            fStart = br.ReadInt32
            fLen = br.ReadInt32
        End Sub

        Sub write(sw As BinaryWriter)
            ' Name, null and spaces make 20 bytes, so the name must be at most 19 characters or
            ' the padding count goes negative. Example: a 15-character name gets 4 spaces.
            Dim ils As Integer = 19 - filename.Length
            Dim db1() As Byte = System.Text.Encoding.ASCII.GetBytes(filename & vbNullChar & New String(" "c, ils))

            sw.Write(db1)

            sw.Write(fStart)
            sw.Write(fLen)
        End Sub
        Public Sub New()
            filename = ""
            fStart = 0
            fLen = 0
        End Sub

    End Class

    ''' <summary>
    ''' Packs every .PMM and .PMP file in the BAG's folder into one BAG: an index of 28-byte records
    ''' followed by the files' bytes. Blank records reserve the index first, then each file is
    ''' appended and its record written into slot n at offset n*28. Example: three files give an
    ''' 84-byte index, and the first file starts at 84.
    ''' </summary>
    Public Sub CreateGroupBag(strBAGFile As String, bDelete As Boolean)
        Dim iFiles As Integer
        DeleteFile(strBAGFile)

        Dim iFileCount As Long = GetBagContentFileCount(strBAGFile)

        Dim fout1 As New FileStream(strBAGFile, FileMode.OpenOrCreate, FileAccess.ReadWrite, FileShare.ReadWrite)
        Dim bw1 As New BinaryWriter(fout1)

        Dim nextHEADER As New pmpBAG

        ' The listing below must find the same files as the count, or the index and the data
        ' overlap.
        For i1 As Long = 0 To iFileCount - 1
            nextHEADER.filename = ""
            nextHEADER.write(bw1)
        Next

        iFiles = 0

        Dim files() As String = Directory.GetFiles(Path.GetDirectoryName(strBAGFile), "*.*")
        For Each s1 As String In files
            If isBagContent(s1) Then

                Dim fin1 As New FileStream(s1, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
                Dim br1 As New BinaryReader(fin1)

                nextHEADER.filename = Path.GetFileName(s1)
                ' The stream length, not the writer position, marks where this file's bytes start,
                ' since the writer was last left at an index slot.
                nextHEADER.fStart = bw1.BaseStream.Length
                nextHEADER.fLen = br1.BaseStream.Length
                ' An empty file still gets a record, with length 0 and no bytes.
                If nextHEADER.fLen > 0 Then

                    Dim byte1() As Byte = br1.ReadBytes(br1.BaseStream.Length)
                    If byte1.Length = 0 Then MsgBox("Err1")
                    bw1.Seek(0, SeekOrigin.End)
                    bw1.Write(byte1)

                Else
                    MsgBox("Err2")
                End If
                br1.Close()
                fin1.Close()

                ' With bDelete, the source file is removed once copied.
                If bDelete = True Then DeleteFile(s1)

                bw1.Seek(iFiles * 28, SeekOrigin.Begin)
                nextHEADER.write(bw1)
                iFiles += 1

            End If
        Next

        bw1.Close()
        fout1.Close()
    End Sub

    ''' <summary>
    ''' Clears old output, loads the options, streams the JFL one line at a time writing each
    ''' feature, then builds the GRP and BAG.
    ''' </summary>
    Public Sub ConvertJFLtoGRP(sJFL As String, sGRP As String, sStyleFile As String)
        _sExportFolder = Path.GetDirectoryName(sGRP)
        _mmFileHeader.version = 2
        _mmFileHeader.mmMin.dX = 0
        _mmFileHeader.mmMin.dY = 0
        _mmFileHeader.mmMax.dX = 0
        _mmFileHeader.mmMax.dY = 0
        _iFixedAttribLength = 64

        'Delete existing GRP file
        ClearTargetFolder(sGRP)
        LoadStyleConfig(sStyleFile, Path.ChangeExtension(sGRP, ".COL"))
        If _sAttribFields <> "" Then
            ' More than one comma means three or more fields, which get 128-character records.
            If getCharCount(_sAttribFields, ",") > 1 Then _iFixedAttribLength = 128
            _srLAY = New StreamWriter(Path.ChangeExtension(sGRP, ".LAY"))
            WriteLAYHeader(_sAttribFields)
        End If
        _iEntNumber = 0

        Dim lTotFilebytes As Integer = GetFileLength(sJFL)
        Dim lFilePos As Integer
        Dim finJFL As New StreamReader(sJFL)
        Try
            While True
                Dim inS As String = finJFL.ReadLine()
                If inS Is Nothing Then Exit While
                ' StreamReader reads ahead in blocks, so this position, and the progress taken
                ' from it, advances in buffer-sized jumps.
                lFilePos = finJFL.BaseStream.Position
                Dim sStyleValue As String = ""
                Dim sClass As String = ExtractJSONfield("_CLASS", inS)
                Dim sGeom As String = ExtractJSONfield("_GEOM", inS)

                ' Lines lacking either _GEOM or _CLASS write nothing but still report progress.
                If Not sGeom = "" And Not sClass = "" Then
                    If sGeom.StartsWith("POLYGON") Then
                        Dim pts = New List(Of dPT3d)
                        WKTtoPTS(sGeom, pts)
                        If _sStyleAttribute <> "" Then
                            sStyleValue = ExtractJSONfield(_sStyleAttribute, inS)
                        End If
                        If _sAnnoFields <> "" Then
                            ' Annotation and the attribute line come before the entity, so texts
                            ' go into T tiles; the type change then makes OpenNewOutputFile reopen
                            ' the L tile.
                            DoFeatureAnnotate(PolyCentre(pts), inS, _sAnnoFields)
                        End If
                        If _sAttribFields <> "" Then
                            DoFeatureAttributes(inS, _sAttribFields)
                        End If
                        mmWritePolyline(pts, sStyleValue, True)
                        _iEntNumber += 1
                    ElseIf sGeom.StartsWith("LINESTRING") Then
                        Dim pts = New List(Of dPT3d)
                        WKTtoPTS(sGeom, pts)
                        Dim dLineLen As Double
                        dLineLen = CalcTotalLength(pts, False)
                        ' Lines of 10000 units or longer, or starting at an X or Y of 1000 or
                        ' less, get no entity, annotation or LAY line.
                        If dLineLen < 10000 And pts.First.X > 1000 And pts.First.Y > 1000 Then
                            If _sStyleAttribute <> "" Then
                                sStyleValue = ExtractJSONfield(_sStyleAttribute, inS)
                            End If
                            If _sAnnoFields <> "" Then
                                DoFeatureAnnotate(pts.First, inS, _sAnnoFields)
                            End If
                            If _sAttribFields <> "" Then
                                DoFeatureAttributes(inS, _sAttribFields)
                            End If
                            mmWritePolyline(pts, sStyleValue, False)
                            _iEntNumber += 1
                        End If

                    Else
                        ' Points count as text when the class is TEXT or the line contains
                        ' 'TextStr:'. TEXTHGT and TEXTROT fall back to TextHeight and
                        ' TextOrientation when they read as 0.
                        If sGeom.StartsWith("POINT") And (sClass = "TEXT" Or inS.Contains("TextStr:")) Then
                            Dim ptextStart As dPT3d = WKTtoPT(sGeom)
                            If ptextStart.X > 1000 And ptextStart.Y > 1000 Then
                                Dim sTextData As String
                                Dim dTextHeight As Double
                                Dim dTextRot As Double

                                sTextData = ExtractJSONfield("TEXTSTR", inS)
                                dTextHeight = ToDouble(ExtractJSONfield("TEXTHGT", inS))
                                dTextRot = ToDouble(ExtractJSONfield("TEXTROT", inS))
                                If dTextHeight = 0 Then dTextHeight = ToDouble(ExtractJSONfield("TextHeight", inS))
                                If dTextRot = 0 Then dTextRot = ToDouble(ExtractJSONfield("TextOrientation", inS))
                                ' Formatting prefixes keep only the part after the first ';'.
                                ' Example: '{\fArial;Hello}' loses its braces and becomes 'Hello'.
                                If sTextData.StartsWith("\") And sTextData.Contains(";") Then sTextData = getCSVField(1, sTextData, ";")
                                If sTextData.StartsWith("{") And sTextData.Contains(";") Then
                                    sTextData = sTextData.Replace("{", "").Replace("}", "")
                                    sTextData = getCSVField(1, sTextData, ";")
                                End If

                                ' A missing height becomes 1, text taller than 25 is dropped, and
                                ' '\P' breaks become separate lines.
                                If dTextHeight = 0 Then dTextHeight = 1
                                If dTextHeight > 25 Then sTextData = ""
                                sTextData = sTextData.Replace("\P", "<CR>")
                                If Not sTextData.Contains("<CR>") Then
                                    If sTextData <> "" Then mmWriteText(ptextStart, sTextData, dTextHeight * 0.9, dTextRot)

                                Else
                                    Dim s1 As String = sTextData.Replace("<CR>", "|")
                                    Dim ls1() As String = s1.Split("|"c)
                                    ' Each line is written at 0.9 of the height, and the start
                                    ' moves down one full height, even past empty lines.
                                    For Each s2 As String In ls1
                                        If s2 <> "" Then mmWriteText(ptextStart, s2, dTextHeight * 0.9, dTextRot)
                                        ptextStart = NewLineCalc(1, ptextStart, dTextHeight, dTextRot)
                                    Next
                                End If
                            End If

                        ElseIf sGeom.StartsWith("POINT") Then
                            ' Other points become one-node entities through mmWritePolyline.
                            Dim pts = New List(Of dPT3d)
                            pts.Add(WKTtoPT(sGeom))
                            If pts.First.X > 1000 And pts.First.Y > 1000 Then
                                If _sStyleAttribute <> "" Then
                                    sStyleValue = ExtractJSONfield(_sStyleAttribute, inS)
                                End If
                                If _sAnnoFields <> "" Then
                                    DoFeatureAnnotate(pts.First, inS, _sAnnoFields)
                                End If
                                If _sAttribFields <> "" Then
                                    DoFeatureAttributes(inS, _sAttribFields)
                                End If
                                mmWritePolyline(pts, sStyleValue, False)
                                _iEntNumber += 1
                            End If

                        End If
                    End If
                End If

                FireProgress(lFilePos, lTotFilebytes)
            End While
        Finally
            ' Closing the open tile flushes its last writes before the group steps read the tiles.
            If Not _sw Is Nothing Then
                _sw.Close()
                _sw = Nothing
            End If
            If Not _br Is Nothing Then
                _br.Close()
                _br = Nothing
            End If
            If Not _fin Is Nothing Then
                _fin.Close()
                _fin = Nothing
            End If
            ' With the tile closed, the next conversion must open its first tile anew.
            _scurrFileNum = ""
            If Not _srLAY Is Nothing Then
                _srLAY.Close()
                _srLAY = Nothing
            End If
            finJFL.Close()
        End Try
        ' The GRP must be built before CreateGroupBag deletes the tiles it reads. With split
        ' folders, each sub-tile folder gets its own GRP and BAG named after the folder, e.g.
        ' 026009\026009.GRP.
        If _bSplitIntoFolders = False Then
            ReBuildMMGroup(sGRP)
            CreateGroupBag(Path.ChangeExtension(sGRP, ".BAG"), True)
        Else
            Dim folders() As String = Directory.GetDirectories(Path.GetDirectoryName(sGRP))
            For Each s0 In folders
                Dim sFolderGRP As String = s0 & "\" & Path.GetFileName(s0) & ".GRP"
                ReBuildMMGroup(sFolderGRP)
                CreateGroupBag(Path.ChangeExtension(sFolderGRP, ".BAG"), True)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Builds folder\&lt;folder name&gt;.GRP listing each subfolder's GRP with type 6, using that
    ''' GRP's first record as its extents. Subfolders without their own GRP are skipped, and the new
    ''' GRP's path is returned.
    ''' </summary>
    Public Function ReBuildMMGroupOfGroups(sFolder As String) As String
        sFolder = sFolder & "\" & Path.GetFileName(sFolder) & ".GRP"
        DeleteFile(sFolder)
        Dim folders() As String = Directory.GetDirectories(Path.GetDirectoryName(sFolder))
        For Each s0 In folders
            Dim sFolderGRP As String = s0 & "\" & Path.GetFileName(s0) & ".GRP"
            If System.IO.File.Exists(sFolderGRP) Then
                Dim fin1 As FileStream = New FileStream(sFolderGRP, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
                Dim br1 As BinaryReader = New BinaryReader(fin1)
                Dim grpHeader As New pmpGroup(br1)
                br1.Close()
                fin1.Close()
                AddGROUPInfo(sFolder, Path.GetFileName(sFolderGRP), grpHeader.dptMin.dX, grpHeader.dptMin.dY, grpHeader.dptMax.dX, grpHeader.dptMax.dY, 6)
            End If
        Next
        Return sFolder
    End Function

End Class
