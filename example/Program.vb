''' <summary>
''' Reads a card's serial as a COM client does: late bound, through CreateObject("madalib.Mada").
''' Arguments: the commission XML file, the read definition (RDX) file and, optionally, the reader
''' name to set as UseReaderName.
''' </summary>
Module Program
    Sub Main(ByVal args() As String)
        Dim mada As Object = CreateObject("madalib.Mada")
        If args.Length > 2 Then
            mada.UseReaderName = args(2)
        End If
        Console.WriteLine(mada.MadaVersion)
        Dim serial As String = mada.MADASerial(args(0), args(1))
        If serial <> "" Then
            Console.WriteLine(serial)
        Else
            Console.WriteLine(mada.LastError)
        End If
    End Sub
End Module
