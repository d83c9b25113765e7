' Each test reads the card serial from two temp files through the readers and card put into
' environment variables, then checks the serial, what UserPass.ini holds afterwards, or which
' message LastError keeps.
Imports Xunit

''' <summary>
''' The version and card-read jobs through the plugin stand-in in stubs/, whose readers and card
''' come from UNIC10_READERS and UNIC10_CARD.
''' </summary>
Public Class CardReaderTests
    Inherits UserPassTest

    Private ReadOnly Xml As String = IO.Path.GetTempFileName()
    Private ReadOnly Rdx As String = IO.Path.GetTempFileName()

    Public Sub New()
        IO.File.WriteAllText(Xml, "<commission/>")
        IO.File.WriteAllText(Rdx, "serial")
        ' Environment variables are process-wide, so each test instance resets them here; each
        ' entry pairs a reader name with a port, here Desk 1 on 3 and Desk 2 on 5.
        Attach("Desk 1=3;Desk 2=5")
    End Sub

    Public Overrides Sub Dispose()
        MyBase.Dispose()
        IO.File.Delete(Xml)
        IO.File.Delete(Rdx)
    End Sub

    Private Shared Sub Attach(ByVal readers As String)
        Environment.SetEnvironmentVariable("UNIC10_READERS", readers)
        Environment.SetEnvironmentVariable("UNIC10_CARD", "04 A1" & vbCrLf & "B2" & Chr(2))
    End Sub

    <Fact>
    Public Sub VersionComesFromThePlugin()
        Dim version As String = ""
        ' The version argument starts blank, so the expected text must be filled in by this
        ' constructor.
        Dim mada As New Mada(version)

        Assert.Equal("UniC10 stand-in 1.0", version)
        Assert.Equal(version, New Mada().MadaVersion)
        Assert.Equal(1, mada.info())
    End Sub

    <Fact>
    Public Sub CardReadGivesTheSerialAndStoresThePort()
        Dim mada As New Mada()

        ' The card text holds a space, a line break and Chr(2), and the expected serial has none
        ' of them.
        Assert.Equal("04A1B2", mada.MADASerial(Xml, Rdx))
        Assert.Equal("", mada.LastError)
        Assert.Equal({"[Mada]", "ReaderName=none", "LastUsedComPort=3"}, IO.File.ReadAllLines(IniPath))
    End Sub

    <Fact>
    Public Sub SavedReaderIsUsedAndFoundAgainOnAnotherPort()
        IO.File.WriteAllLines(IniPath, {"[Mada]", "ReaderName=Desk 2", "LastUsedComPort=5"})
        Dim mada As New Mada()

        Assert.Equal("04A1B2", mada.MADASerial(Xml, Rdx))
        Assert.Equal("", mada.LastError)
        Attach("Desk 1=3;Desk 2=7")
        ' Same Mada, with Desk 2 moved from port 5 to 7: the saved reader is still found, and 7
        ' replaces 5 in the file.
        Assert.Equal("04A1B2", mada.MADASerial(Xml, Rdx))
        Assert.Equal({"[Mada]", "ReaderName=Desk 2", "LastUsedComPort=7"}, IO.File.ReadAllLines(IniPath))
    End Sub

    Private Shared Function ErrorOf(ByVal xmlFile As String, ByVal rdxFile As String) As String
        Dim mada As New Mada()
        Assert.Null(mada.MADASerial(xmlFile, rdxFile))
        Return mada.LastError
    End Function

    <Fact>
    Public Sub MADASerialReportsTheStepThatFailedFirst()
        ' Earlier breaks stay in place, so with an empty RDX and a bad commission the commission
        ' message wins, and with no readers as well the connection message wins.
        Assert.Equal("Error in MADASerial: XML or RDX not defined", ErrorOf(Xml & ".missing", Rdx))
        IO.File.WriteAllText(Rdx, "")
        Assert.Equal("Error in LoadReadDefinition: File is no valid read definition file", ErrorOf(Xml, Rdx))
        IO.File.WriteAllText(Xml, "commission")
        Assert.Equal("Error in PrepareCoding: Commission file invalid.", ErrorOf(Xml, Rdx))
        Attach("")
        Assert.Equal("Unable to connect", ErrorOf(Xml, Rdx))
    End Sub

    <Fact>
    Public Sub FirstErrorIsKeptOverALaterOne()
        Dim mada As New Mada()
        Attach("")
        mada.MADASerial(Xml, Rdx)
        ' This call fails for a missing RDX, yet LastError keeps the first message.
        mada.MADASerial(Xml, Rdx & ".missing")

        Assert.Equal("Unable to connect", mada.LastError)
    End Sub
End Class
