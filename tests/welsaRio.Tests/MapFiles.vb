' Mono 6.8 crashes now and then (SIGSEGV) when two test classes run at once; run them one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Reads back what JFLtoGRP writes: BAG contents, GRP records and tile entities.
''' </summary>
Public Module MapFiles

    Public Function NewFolder() As String
        Dim sFolder As String = Path.Combine(Path.GetTempPath(), "welsaRioTests", Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(sFolder)
        Return sFolder
    End Function

    Public Function ReadBag(sBag As String) As Dictionary(Of String, Byte())
        Dim files As New Dictionary(Of String, Byte())
        Dim bytes() As Byte = File.ReadAllBytes(sBag)
        Using br As New BinaryReader(New MemoryStream(bytes))
            Dim first As New JFLtoGRP.pmpBAG(br)
            Dim iCount As Integer = first.fStart \ 28
            Dim entries As New List(Of JFLtoGRP.pmpBAG) From {first}
            For i As Integer = 1 To iCount - 1
                entries.Add(New JFLtoGRP.pmpBAG(br))
            Next
            For Each e In entries
                files(e.filename) = bytes.Skip(e.fStart).Take(e.fLen).ToArray()
            Next
        End Using
        Return files
    End Function

    Public Function ReadGroup(sGRP As String) As List(Of JFLtoGRP.pmpGroup)
        Dim records As New List(Of JFLtoGRP.pmpGroup)
        Using br As New BinaryReader(File.OpenRead(sGRP))
            While br.BaseStream.Position < br.BaseStream.Length
                records.Add(New JFLtoGRP.pmpGroup(br))
            End While
        End Using
        Return records
    End Function

    ''' <summary>
    ''' The entities of a tile: the type, then the node count of a polyline or the text of a text.
    ''' </summary>
    Public Function ReadEntities(tile() As Byte) As List(Of Tuple(Of Byte, String))
        Dim entities As New List(Of Tuple(Of Byte, String))
        Using br As New BinaryReader(New MemoryStream(tile))
            Dim header As New JFLtoGRP.mmFileHeader
            header.read(br)
            While br.BaseStream.Position < br.BaseStream.Length
                Dim iType As Byte = br.ReadByte()
                br.ReadBytes(8)
                Dim iLen As Short = br.ReadInt16()
                br.ReadBytes(3)
                If iType = 2 Then
                    Dim iNodes As Short = br.ReadInt16()
                    br.ReadBytes(16 + 4 * (iNodes - 1))
                    entities.Add(Tuple.Create(iType, iNodes.ToString()))
                Else
                    br.ReadBytes(20)
                    entities.Add(Tuple.Create(iType, Text.Encoding.ASCII.GetString(br.ReadBytes(iLen - 20))))
                End If
            End While
        End Using
        Return entities
    End Function

End Module
