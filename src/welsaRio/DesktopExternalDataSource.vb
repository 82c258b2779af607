''' <summary>
''' The desktop data source the service calls: loads JFL features into a SQLite database, turns
''' assignment requests into assignment JFL files and converts waiting background maps.
''' </summary>
Public Class DesktopExternalDataSource

    Private ReadOnly _settings As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

    Public Sub SetDataSourceSetting(sKey As String, sValue As String)
        _settings(sKey) = sValue
    End Sub

    Private Function Setting(sKey As String) As String
        Dim sValue As String = ""
        _settings.TryGetValue(sKey, sValue)
        Return If(sValue, "")
    End Function

    ''' <summary>
    ''' The value of key:"…" in a file, "" when absent.
    ''' </summary>
    Public Function GetSetting(sKey As String, sFile As String) As String
        Return ExtractJSONfield(sKey, File.ReadAllText(sFile))
    End Function

    ''' <summary>
    ''' Loads each feature line of a JFL file into the table named by its _CLASS, one TEXT column a
    ''' field. A feature whose _FOID is already in the table replaces that row.
    ''' </summary>
    Public Sub LoadExternalDBFromJFL(sDB As String, sJFL As String)
        If Not Path.IsPathRooted(sDB) And Setting("K-Integration") <> "" Then sDB = Path.Combine(Setting("K-Integration"), sDB)
        Using con As New SqliteConnection("Data Source=" & sDB)
            con.Open()
            Dim tables As New Dictionary(Of String, List(Of String))
            Using tran As SqliteTransaction = con.BeginTransaction()
                For Each sLine As String In File.ReadLines(sJFL)
                    Dim sClass As String = ExtractJSONfield("_CLASS", sLine)
                    Dim sFoid As String = ExtractJSONfield("_FOID", sLine)
                    If sClass = "" Or sFoid = "" Then Continue For
                    Dim fields As New List(Of String)
                    Dim values As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
                    For Each m As Match In Regex.Matches(sLine, "([A-Za-z_]\w*)\s*:\s*""([^""]*)""")
                        If values.ContainsKey(m.Groups(1).Value) Then Continue For
                        fields.Add(m.Groups(1).Value)
                        values.Add(m.Groups(1).Value, m.Groups(2).Value)
                    Next
                    Dim sTable As String = QuoteName(sClass)
                    EnsureColumns(con, sTable, fields, tables)
                    Using cmd As SqliteCommand = con.CreateCommand()
                        cmd.CommandText = "DELETE FROM " & sTable & " WHERE ""_FOID"" = @foid"
                        cmd.Parameters.AddWithValue("@foid", sFoid)
                        cmd.ExecuteNonQuery()
                        cmd.Parameters.Clear()
                        Dim names As New List(Of String)
                        For i As Integer = 0 To fields.Count - 1
                            names.Add(QuoteName(fields(i)))
                            cmd.Parameters.AddWithValue("@p" & i, values(fields(i)))
                        Next
                        cmd.CommandText = "INSERT INTO " & sTable & " (" & String.Join(",", names) & ") VALUES (" &
                            String.Join(",", Enumerable.Range(0, fields.Count).Select(Function(i) "@p" & i)) & ")"
                        cmd.ExecuteNonQuery()
                    End Using
                Next
                tran.Commit()
            End Using
        End Using
    End Sub

    Private Shared Function QuoteName(sName As String) As String
        Return """" & sName.Replace("""", """""") & """"
    End Function

    ''' <summary>
    ''' Creates the table and adds any of the fields it lacks as TEXT columns. tables keeps the
    ''' columns of each table met so far, so each table is read once a load.
    ''' </summary>
    Private Shared Sub EnsureColumns(con As SqliteConnection, sTable As String, fields As List(Of String), tables As Dictionary(Of String, List(Of String)))
        Dim columns As List(Of String) = Nothing
        Using cmd As SqliteCommand = con.CreateCommand()
            If Not tables.TryGetValue(sTable, columns) Then
                columns = New List(Of String)
                tables(sTable) = columns
                cmd.CommandText = "CREATE TABLE IF NOT EXISTS " & sTable & " (""_FOID"" TEXT)"
                cmd.ExecuteNonQuery()
                cmd.CommandText = "PRAGMA table_info(" & sTable & ")"
                Using rdr As SqliteDataReader = cmd.ExecuteReader()
                    While rdr.Read()
                        columns.Add(rdr.GetString(1))
                    End While
                End Using
            End If
            For Each sField As String In fields
                If columns.Contains(sField, StringComparer.OrdinalIgnoreCase) Then Continue For
                cmd.CommandText = "ALTER TABLE " & sTable & " ADD COLUMN " & QuoteName(sField) & " TEXT"
                cmd.ExecuteNonQuery()
                columns.Add(sField)
            Next
        End Using
    End Sub

    ''' <summary>
    ''' Writes an assignment JFL: a header for the user, then each feature line of the request.
    ''' Returns the number of features written.
    ''' </summary>
    Public Function CreateAssignmentFromRequest(sReqFile As String, sJFLFile As String, sUser As String) As Integer
        Dim features As List(Of String) = File.ReadLines(sReqFile).
            SkipWhile(Function(l) ExtractJSONfield("USER", l) = "").Skip(1).
            Where(Function(l) ExtractJSONfield("_CLASS", l) <> "").ToList()
        Dim sHeader As String = "{" & String.Format("Company:""{0}"", Name:""{1}"",User:""{2}"",DateCreated:""{3}"",TimeCreated:""{4}""",
            Setting("IntegrationCompany"), Path.GetFileNameWithoutExtension(sJFLFile), sUser,
            DateTime.Now.ToString("dd/MMM/yyyy"), DateTime.Now.ToString("HH:mm:ss")) & "}," & vbCrLf
        WriteCompleteFile(sJFLFile, sHeader & String.Join(vbCrLf, features) & vbCrLf)
        Return features.Count
    End Function

    ''' <summary>
    ''' Converts each background map waiting as a JFL in the temp maps folder into a zip of its GRP,
    ''' BAG and style files. Returns the maps folder, or "" when no map and no zip waits there.
    ''' </summary>
    Public Function AnyMapsToConvert() As String
        Dim sMaps As String = GetTempFolder() & "\maps"
        If Not Directory.Exists(sMaps) Then Return ""
        Dim maps() As String = Directory.GetFiles(sMaps, "*.JFL")
        If maps.Length = 0 And Directory.GetFiles(sMaps, "*.zip").Length = 0 Then Return ""
        For Each sJFL As String In maps
            Dim sName As String = Path.GetFileNameWithoutExtension(sJFL)
            Dim sFolder As String = sMaps & "\" & sName
            Dim conv As New JFLtoGRP
            conv.ConvertJFLtoGRP(sJFL, sFolder & "\" & sName & ".GRP", Path.ChangeExtension(sJFL, ".STY"))
            DeleteFile(sFolder & ".zip")
            ZipFile.CreateFromDirectory(sFolder, sFolder & ".zip")
            DeleteFile(sJFL)
            Directory.Delete(sFolder, True)
        Next
        Return sMaps
    End Function

End Class
