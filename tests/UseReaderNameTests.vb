' Checks that UseReaderName is kept in UserPass.ini, so a later Mada reads what an earlier one
' set, and that no reader is stored as none.
Imports Xunit

Public Class UseReaderNameTests
    Inherits UserPassTest

    <Fact>
    Public Sub ReaderNameSetOnOneMadaIsReadByTheNext()
        Dim first As New Mada()
        first.UseReaderName = "Desk 1"

        Assert.Equal("Desk 1", New Mada().UseReaderName)
        Assert.Equal({"[Mada]", "ReaderName=Desk 1"}, IO.File.ReadAllLines(IniPath))
    End Sub

    <Theory>
    <InlineData("")>
    <InlineData(" None ")>
    Public Sub NoReaderReadsBackBlankAndStoresNone(ByVal value As String)
        Dim first As New Mada()
        first.UseReaderName = "Desk 1"
        first.UseReaderName = value

        Assert.Equal("", New Mada().UseReaderName)
        ' Lowercasing makes the check ignore how the section and key names are cased in the file.
        Assert.Equal({"[mada]", "readername=none"}, IO.File.ReadAllLines(IniPath).Select(Function(l) LCase(l)))
    End Sub

    <Fact>
    Public Sub FirstReadWritesNoneWhenTheKeyIsMissing()
        IO.File.WriteAllLines(IniPath, {"[Mada]", "LastUsedComPort=3"})

        Assert.Equal("", New Mada().UseReaderName)
        ' The missing key is added after the section's last line and reads back blank.
        Assert.Equal({"[Mada]", "LastUsedComPort=3", "ReaderName=none"}, IO.File.ReadAllLines(IniPath))
    End Sub

    <Fact>
    Public Sub SettingAReaderWithoutTheSettingsFileRaisesNoError()
        ' The base class's Dispose writes the file back afterwards.
        IO.File.Delete(IniPath)
        Dim mada As New Mada()
        mada.UseReaderName = "Desk 1"

        Assert.Equal("Desk 1", mada.UseReaderName)
    End Sub
End Class
