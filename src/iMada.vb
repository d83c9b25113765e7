''' <summary>
''' The members of Mada that its Implements clauses name.
''' </summary>
Public Interface iMada
    Function info() As Integer
    Function MADASerial(ByVal XMLFile As String, ByVal RDXFile As String) As String
    Sub Disconnect()
End Interface
