' Stand-in for asc2dssGrid.exe, the converter that writes an ESRI ASCII grid into a DSS file
' (the real converter and the DSS library can't be had here).
'
'   asc2dssGrid INPUT=<ascii grid> DSSFILE=<dss file> PATHNAME=/A/B/C/D/E/F/ [DTYPE=x] [DUNIT=x] [GRIDTYPE=x]
'
' The DSS file it writes is plain text: the first line "DSS GRID FILE", then one record per
' pathname (a record of the same pathname is replaced):
'
'   RECORD /A/B/C/D/E/F/
'   DTYPE <data type>
'   DUNIT <units>
'   GRIDTYPE <grid type>
'   <the lines of the ESRI ASCII grid>
'   END RECORD
'
' Exit codes: 0 written; 1 bad arguments; 2 the input is not a readable ESRI ASCII grid.
Imports System.IO

Public Module Asc2DssGrid

    Public Const Header As String = "DSS GRID FILE"

    Public Function Main(ByVal args As String()) As Integer
        Dim values As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        For Each arg In args
            Dim i = arg.IndexOf("="c)
            If i <= 0 Then Return Fail(1, "Bad argument: " & arg)
            values(arg.Substring(0, i)) = arg.Substring(i + 1).Trim(""""c)
        Next
        For Each key In {"INPUT", "DSSFILE", "PATHNAME"}
            If Not values.ContainsKey(key) OrElse values(key) = "" Then Return Fail(1, key & " is missing.")
        Next
        Dim pathname = values("PATHNAME")
        If Not pathname.StartsWith("/") OrElse Not pathname.EndsWith("/") OrElse pathname.Split("/"c).Length <> 8 Then
            Return Fail(1, "PATHNAME must have six parts: /A/B/C/D/E/F/")
        End If

        Dim grid As String()
        Try
            grid = ReadGrid(values("INPUT"))
        Catch ex As Exception
            Return Fail(2, values("INPUT") & ": " & ex.Message)
        End Try

        Dim record As New List(Of String) From {"RECORD " & pathname}
        For Each key In {"DTYPE", "DUNIT", "GRIDTYPE"}
            record.Add(key & " " & If(values.ContainsKey(key), values(key), ""))
        Next
        record.AddRange(grid)
        record.Add("END RECORD")

        Dim lines As New List(Of String) From {Header}
        If File.Exists(values("DSSFILE")) Then
            Dim old = File.ReadAllLines(values("DSSFILE"))
            If old.Length = 0 OrElse old(0) <> Header Then Return Fail(1, values("DSSFILE") & " is not a DSS grid file.")
            Dim skip = False
            For Each line In old.Skip(1)
                If line = "RECORD " & pathname Then skip = True
                If Not skip Then lines.Add(line)
                If line = "END RECORD" Then skip = False
            Next
        End If
        lines.AddRange(record)
        File.WriteAllLines(values("DSSFILE"), lines)
        Return 0
    End Function

    ''' <summary>The lines of an ESRI ASCII grid, checked: six header lines, nrows rows of ncols numbers.</summary>
    Private Function ReadGrid(ByVal path As String) As String()
        Dim lines = File.ReadAllLines(path).Where(Function(l) l.Trim() <> "").ToArray()
        Dim header As New Dictionary(Of String, Double)(StringComparer.OrdinalIgnoreCase)
        Dim n = 0
        While n < lines.Length AndAlso Char.IsLetter(lines(n).Trim()(0))
            Dim parts = lines(n).Split({" "c, vbTab}, StringSplitOptions.RemoveEmptyEntries)
            header(parts(0)) = Double.Parse(parts(1), Globalization.CultureInfo.InvariantCulture)
            n += 1
        End While
        For Each key In {"ncols", "nrows", "cellsize"}
            If Not header.ContainsKey(key) Then Throw New InvalidDataException(key & " is missing.")
        Next
        If lines.Length - n <> header("nrows") Then Throw New InvalidDataException("The grid has " & (lines.Length - n) & " rows, not " & header("nrows") & ".")
        For Each row In lines.Skip(n)
            Dim cells = row.Split({" "c, vbTab}, StringSplitOptions.RemoveEmptyEntries)
            If cells.Length <> header("ncols") Then Throw New InvalidDataException("A row has " & cells.Length & " values, not " & header("ncols") & ".")
            For Each cell In cells
                Double.Parse(cell, Globalization.CultureInfo.InvariantCulture)
            Next
        Next
        Return lines
    End Function

    Private Function Fail(ByVal code As Integer, ByVal message As String) As Integer
        Console.Error.WriteLine(message)
        Return code
    End Function

End Module
