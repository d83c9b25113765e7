' Checks INIDatei against a temp file: case-blind lookup, trimming, the Laenge - 1 cut and the
' default on reads, and in-place, in-section and end-of-file placement on writes.
Imports Xunit

Public Class INIDateiTests
    Implements IDisposable

    Private ReadOnly Pfad As String = IO.Path.GetTempFileName()

    Public Sub Dispose() Implements IDisposable.Dispose
        IO.File.Delete(Pfad)
    End Sub

    <Fact>
    Public Sub ReadingMatchesNamesInAnyCaseAndFallsBackToTheDefault()
        IO.File.WriteAllLines(Pfad, {"[Other]", "Key=other", "[Mada]", "  readername =  Desk 1  "})
        Dim ini As New INIDatei(Pfad)

        Assert.Equal("Desk 1", ini.WertLesen("MADA", "ReaderName", "x", 1024))
        ' Laenge 5 allows four characters, so "Desk 1" comes back as "Desk".
        Assert.Equal("Desk", ini.WertLesen("Mada", "ReaderName", "x", 5))
        Assert.Equal("x", ini.WertLesen("Mada", "Key", "x", 1024))
        Assert.Equal("x", ini.WertLesen("Missing", "ReaderName", "x", 1024))
        Assert.Equal("x", New INIDatei(Pfad & ".missing").WertLesen("Mada", "ReaderName", "x", 1024))
    End Sub

    <Fact>
    Public Sub WritingReplacesOrAddsAndKeepsTheOtherLines()
        IO.File.WriteAllLines(Pfad, {"; settings", "[mada]", "ReaderName=none", "", "[Other]", "Key=other"})
        Dim ini As New INIDatei(Pfad)

        ini.WertSchreiben("Mada", "READERNAME", "Desk 1")
        ini.WertSchreiben("Mada", "LastUsedComPort", "3")
        ini.WertSchreiben("New", "Key", "new")

        ' READERNAME replaces the old line in its own casing, LastUsedComPort goes after the
        ' section's last non-blank line and so before the blank one, and [New] is appended at the
        ' end.
        Assert.Equal({"; settings", "[mada]", "READERNAME=Desk 1", "LastUsedComPort=3", "", "[Other]", "Key=other", "[New]", "Key=new"}, IO.File.ReadAllLines(Pfad))
    End Sub
End Class
