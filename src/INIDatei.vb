''' <summary>
''' Reads and writes values of one settings (INI) file in managed code, the way the Windows profile
''' functions do: section and key names match whatever their case, and every line that is not
''' written to stays as it was.
''' </summary>
Public Class INIDatei
    Private ReadOnly Pfad As String

    Public Sub New(ByVal Pfad As String)
        Me.Pfad = Pfad
    End Sub

    ''' <summary>
    ''' The trimmed value of the key in the section, or Standard when the file, the section or the
    ''' key is missing. Laenge is the buffer size, so at most Laenge - 1 characters come back.
    ''' </summary>
    Public Function WertLesen(ByVal Sektion As String, ByVal Schluessel As String, ByVal Standard As String, ByVal Laenge As Integer) As String
        Dim zeilen As List(Of String) = Lesen()
        Dim kopf, zeile, ende As Integer
        Suchen(zeilen, Sektion, Schluessel, kopf, zeile, ende)
        Dim wert As String = Standard
        If zeile > -1 Then
            wert = Trim(zeilen(zeile).Substring(zeilen(zeile).IndexOf("=") + 1))
        End If
        Return Left(wert, Laenge - 1)
    End Function

    ''' <summary>
    ''' Replaces the key's value in its section, adds the key after the last line of its section
    ''' when it is missing, and adds the section at the end of the file when that is missing.
    ''' </summary>
    Public Sub WertSchreiben(ByVal Sektion As String, ByVal Schluessel As String, ByVal Wert As String)
        Dim zeilen As List(Of String) = Lesen()
        Dim kopf, zeile, ende As Integer
        Suchen(zeilen, Sektion, Schluessel, kopf, zeile, ende)
        Dim neu As String = Schluessel & "=" & Wert
        If zeile > -1 Then
            zeilen(zeile) = neu
        ElseIf kopf > -1 Then
            zeilen.Insert(ende + 1, neu)
        Else
            zeilen.Add("[" & Sektion & "]")
            zeilen.Add(neu)
        End If
        IO.File.WriteAllLines(Pfad, zeilen)
    End Sub

    Private Function Lesen() As List(Of String)
        If IO.File.Exists(Pfad) Then
            Return New List(Of String)(IO.File.ReadAllLines(Pfad))
        End If
        Return New List(Of String)
    End Function

    ''' <summary>
    ''' Finds the first header of the section, the key's line in that section and the section's last
    ''' non-blank line; each is -1 when it is missing.
    ''' </summary>
    Private Sub Suchen(ByVal zeilen As List(Of String), ByVal Sektion As String, ByVal Schluessel As String, ByRef kopf As Integer, ByRef zeile As Integer, ByRef ende As Integer)
        kopf = -1
        zeile = -1
        ende = -1
        Dim drin As Boolean = False
        For i As Integer = 0 To zeilen.Count - 1
            Dim z As String = Trim(zeilen(i))
            If z.StartsWith("[") AndAlso z.Contains("]") Then
                drin = (kopf = -1) AndAlso String.Equals(Trim(z.Substring(1, z.IndexOf("]") - 1)), Sektion, StringComparison.OrdinalIgnoreCase)
                If drin Then
                    kopf = i
                    ende = i
                End If
            ElseIf drin AndAlso z <> "" Then
                ende = i
                Dim p As Integer = z.IndexOf("=")
                If zeile = -1 AndAlso p > 0 AndAlso String.Equals(Trim(z.Substring(0, p)), Schluessel, StringComparison.OrdinalIgnoreCase) Then
                    zeile = i
                End If
            End If
        Next
    End Sub
End Class
