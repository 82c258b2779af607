''' <summary>
''' A 2D point.
''' </summary>
Public Class dPT
    Public X As Double
    Public Y As Double
End Class

''' <summary>
''' A 3D point, as read from a WKT geometry.
''' </summary>
Public Class dPT3d
    Public X As Double
    Public Y As Double
    Public Z As Double

    Public Sub New()
    End Sub

    Public Sub New(x As Double, y As Double, z As Double)
        Me.X = x
        Me.Y = y
        Me.Z = z
    End Sub
End Class

''' <summary>
''' Shared helpers for reading JFL lines, WKT geometry and files.
''' </summary>
Public Module GeneralFunctions

    ''' <summary>
    ''' The value of field:"value" in a JFL line. Keys are unquoted, may have spaces around the
    ''' colon and are matched whole, ignoring case. Returns "" when the field is absent.
    ''' </summary>
    Public Function ExtractJSONfield(sField As String, sLine As String) As String
        If String.IsNullOrEmpty(sField) Or String.IsNullOrEmpty(sLine) Then Return ""
        Dim m As Match = Regex.Match(sLine, "(?<![\w])" & Regex.Escape(sField) & "\s*:\s*""([^""]*)""", RegexOptions.IgnoreCase)
        If m.Success Then Return m.Groups(1).Value
        Return ""
    End Function

    ''' <summary>
    ''' The 0-based field of a separated text, "" past the end.
    ''' </summary>
    Public Function getCSVField(iIndex As Integer, sText As String, sSep As String) As String
        If sText Is Nothing Then Return ""
        Dim fields() As String = sText.Split(New String() {sSep}, StringSplitOptions.None)
        If iIndex < 0 Or iIndex >= fields.Length Then Return ""
        Return fields(iIndex)
    End Function

    Public Function getCharCount(sText As String, sChar As String) As Integer
        If String.IsNullOrEmpty(sText) Or String.IsNullOrEmpty(sChar) Then Return 0
        Return sText.Count(Function(c) c = sChar(0))
    End Function

    Public Function ToInt(sValue As String) As Integer
        Return CInt(Math.Round(ToDouble(sValue)))
    End Function

    ''' <summary>
    ''' Parses with the invariant culture; 0 when the text is not a number.
    ''' </summary>
    Public Function ToDouble(sValue As String) As Double
        Dim d As Double
        If Double.TryParse(sValue, NumberStyles.Float, CultureInfo.InvariantCulture, d) Then Return d
        Return 0
    End Function

    Public Function asDegs(dRadians As Double) As Double
        Return dRadians * 180 / Math.PI
    End Function

    ''' <summary>
    ''' Fills pts from a LINESTRING, or the outer ring of a POLYGON, with 2 or 3 ordinates a point.
    ''' </summary>
    Public Sub WKTtoPTS(sWKT As String, pts As List(Of dPT3d))
        Dim iStart As Integer = sWKT.IndexOf("("c)
        If iStart < 0 Then Exit Sub
        Dim sBody As String = sWKT.Substring(iStart).TrimStart("("c, " "c)
        Dim iEnd As Integer = sBody.IndexOf(")"c)
        If iEnd >= 0 Then sBody = sBody.Substring(0, iEnd)
        For Each sPoint As String In sBody.Split(","c)
            Dim pt As dPT3d = ParsePoint(sPoint)
            If Not pt Is Nothing Then pts.Add(pt)
        Next
    End Sub

    ''' <summary>
    ''' The point of a POINT geometry.
    ''' </summary>
    Public Function WKTtoPT(sWKT As String) As dPT3d
        Dim pts As New List(Of dPT3d)
        WKTtoPTS(sWKT, pts)
        If pts.Count = 0 Then Return New dPT3d
        Return pts(0)
    End Function

    Private Function ParsePoint(sPoint As String) As dPT3d
        Dim ords() As String = sPoint.Trim().Split(New Char() {" "c, ControlChars.Tab}, StringSplitOptions.RemoveEmptyEntries)
        If ords.Length < 2 Then Return Nothing
        Dim pt As New dPT3d(ToDouble(ords(0)), ToDouble(ords(1)), 0)
        If ords.Length > 2 Then pt.Z = ToDouble(ords(2))
        Return pt
    End Function

    ''' <summary>
    ''' The centroid of the area the ring encloses; the mean of the points when it has no area.
    ''' </summary>
    Public Function PolyCentre(pts As List(Of dPT3d)) As dPT3d
        Dim dArea, dCX, dCY As Double
        For i As Integer = 0 To pts.Count - 1
            Dim p1 As dPT3d = pts(i)
            Dim p2 As dPT3d = pts((i + 1) Mod pts.Count)
            Dim dCross As Double = p1.X * p2.Y - p2.X * p1.Y
            dArea += dCross
            dCX += (p1.X + p2.X) * dCross
            dCY += (p1.Y + p2.Y) * dCross
        Next
        If dArea = 0 Then
            Return New dPT3d(pts.Average(Function(p) p.X), pts.Average(Function(p) p.Y), 0)
        End If
        Return New dPT3d(dCX / (3 * dArea), dCY / (3 * dArea), 0)
    End Function

    Public Function CalcTotalLength(pts As List(Of dPT3d), bClosed As Boolean) As Double
        Dim dLen As Double = 0
        For i As Integer = 1 To pts.Count - 1
            dLen += Math.Sqrt((pts(i).X - pts(i - 1).X) ^ 2 + (pts(i).Y - pts(i - 1).Y) ^ 2)
        Next
        If bClosed And pts.Count > 1 Then
            dLen += Math.Sqrt((pts.First.X - pts.Last.X) ^ 2 + (pts.First.Y - pts.Last.Y) ^ 2)
        End If
        Return dLen
    End Function

    Public Sub DeleteFile(sFile As String)
        If File.Exists(sFile) Then File.Delete(sFile)
    End Sub

    Public Sub DeleteFiles(sFolder As String, sPattern As String)
        If Not Directory.Exists(sFolder) Then Exit Sub
        For Each sFile As String In Directory.GetFiles(sFolder, sPattern)
            File.Delete(sFile)
        Next
    End Sub

    Public Function GetTempFolder() As String
        Return Path.GetTempPath().TrimEnd(Path.DirectorySeparatorChar, "\"c)
    End Function

    Public Function GetFileLength(sFile As String) As Long
        Return New FileInfo(sFile).Length
    End Function

    Public Function ReadAllLines(sFile As String) As List(Of String)
        Return File.ReadAllLines(sFile).ToList()
    End Function

    Public Sub WriteCompleteFile(sFile As String, sText As String)
        File.WriteAllText(sFile, sText)
    End Sub

    Public Function GetColorFromName(sName As String) As Color
        Return Color.FromName(sName)
    End Function

End Module
