Imports System.Runtime.InteropServices

''' <summary>
''' Exposes card-serial reading to COM clients over the plugin library's flat exported functions.
''' Every public member runs under On Error Resume Next, so failures never reach the caller as
''' exceptions. Instead, each failure writes _LastError only while it is still blank, which means
''' the first message wins. _LastError is reset only in the constructors, so one instance keeps its
''' first error across later calls.
''' </summary>
<ComClass(Mada.ClassId, Mada.InterfaceId, Mada.EventsId)> _
<Serializable()> _
Public Class Mada
    Implements iMada
#Region "COM GUIDs"
    ' These  GUIDs provide the COM identity for this class 
    ' and its COM interfaces. If you change them, existing 
    ' clients will no longer be able to access the class.
    Public Const ClassId As String = "f0b38dda-533b-4a70-bc17-71f7a772a957"
    Public Const InterfaceId As String = "e57bdb1e-91fa-41b6-801e-889f6c0d9451"
    Public Const EventsId As String = "99dd8b51-5e54-4ded-a7b1-99a7abf8b94d"
#End Region
    ' A creatable COM class must have a Public Sub New() 
    ' with no parameters, otherwise, the class will not be 
    ' registered in the COM registry and cannot be created 
    ' via CreateObject.

    <System.Runtime.InteropServices.UnmanagedFunctionPointer(System.Runtime.InteropServices.CallingConvention.StdCall)> _
    Private Delegate Sub TCodingCallback(ByVal wParam As Int32, ByVal lParam As Int32)

    Private fpCodingCallback As TCodingCallback

    Private AssemblyPath As String = Replace(New Uri(System.Reflection.Assembly.GetExecutingAssembly().CodeBase).AbsolutePath, "/", "\")

    '1. Get Registered Reader Names (inc autoconnect) (multiwide to localvariant by trenner)
    Private Declare Sub GetRegisteredReaderNames Lib "UniC10_Plugin.dll" (ByRef readerNames As IntPtr)
    ''' <summary>
    ''' Releases strings that the plugin returns. Every pointer the plugin hands back in this class
    ''' is first copied into a managed string with PtrToStringUni and then passed here, so the copy
    ''' must come before the free.
    ''' </summary>
    Private Declare Sub FreeWideChar Lib "UniC10_Plugin.dll" (ByVal wideChar As IntPtr)

    '2. Connect Reader
    Private Declare Function ConnectReader Lib "UniC10_Plugin.dll" (ByVal readerName As IntPtr, ByVal comPort As Byte, ByVal baudrate As UInteger, ByVal stopbits As Byte, ByVal databits As Byte, ByVal parity As Byte) As Integer

    '3. Prepare coding XML (Will also validate and search card) - card type form MADA commission shoul be detected (in edTranspType)
    Private Declare Function PrepareCoding Lib "UniC10_Plugin.dll" (ByVal commXML As IntPtr, ByVal codingCallback As IntPtr, ByVal parent As IntPtr, ByRef estimatedCreationSteps As Integer, ByRef hasCardID As Byte, ByRef maxCardID As IntPtr, ByRef varData As IntPtr) As Integer

    '4. Code (uses callbacks for process bar!)
    Private Declare Function Code Lib "UniC10_Plugin.dll" (ByVal cardID As IntPtr, ByVal varData As IntPtr) As Integer

    Private Declare Function SleepAndCode Lib "UniC10_Plugin.dll" (ByVal cardID As IntPtr, ByVal varData As IntPtr, ByVal searchSleep As Integer) As Integer

    Private Declare Function CodeWithCallback Lib "UniC10_Plugin.dll" (ByVal cardID As IntPtr, ByVal varData As IntPtr, ByVal searchSleep As Integer, ByVal codingCallback As TCodingCallback) As Integer

    '5. Get DLL Version

    Private Declare Function GetDLLVersion Lib "UniC10_Plugin.dll" () As IntPtr
    '6. Check if Pcsc Reader
    Private Declare Function IsPCSCReader Lib "UniC10_Plugin.dll" (ByVal readerName As IntPtr) As Integer

    '7. Get Coding State
    'this returns the index of the last or current coding step
    '-1 means: No real coding in progress
    Private Declare Function GetCodingState Lib "UniC10_Plugin.dll" () As Integer

    '8. Check Reader Connection (0 connected, 1 not connected, 2 not connected but autoconnect)
    Private Declare Function CheckReaderConnection Lib "UniC10_Plugin.dll" () As Integer

    '9. Disconnect
    Private Declare Sub DisconnectReader Lib "UniC10_Plugin.dll" ()

    '10. Language
    Private Declare Sub SetLanguage Lib "UniC10_Plugin.dll" (ByVal lang As IntPtr)

    '11. Register (shows register dialog if unregistered)
    ' 0: OK (registered)
    ' 1: Invalid LicenseKey
    ' 2: No Data avaliable
    ' 3: Update failed
    ' -1: Cancelled by user
    Private Declare Function PerformRegistration Lib "UniC10_Plugin.dll" (ByVal parent As IntPtr) As Integer

    '12. Get Customer Code
    Private Declare Function GetCustomerCode Lib "UniC10_Plugin.dll" () As IntPtr

    '13. Get Reader SNR
    Private Declare Function GetReaderSNR Lib "UniC10_Plugin.dll" () As IntPtr

    '14. Clear Registration
    Private Declare Sub ClearRegistration Lib "UniC10_Plugin.dll" ()

    '15. Search for Cards:
    ' !!! No need to call this function if PrepareCoding was succesfull.
    ' returns: 0: OK
    ' >1000: LastErrLegBootMode
    ' >2000: LastErrLegMasterLengthMissing
    ' >4000: LastErrTimeouts
    Private Declare Function SearchCards Lib "UniC10_Plugin.dll" (ByVal transType As IntPtr, ByRef transDesc As IntPtr) As Integer

    '16. Search for Cards with Extra Info:
    Private Declare Function SearchCardsExtraInfo Lib "UniC10_Plugin.dll" (ByVal transType As IntPtr, ByRef transDesc As IntPtr) As Integer

    '17. Read Legic Master Card
    Private Declare Function ReadLegicMaster Lib "UniC10_Plugin.dll" () As Integer

    '18. Check Legic Masters (returns: 0: OK 1: Read master Needed 2: no Reader Connected)
    Private Declare Function CheckLegicMasters Lib "UniC10_Plugin.dll" (ByRef missingMasters As IntPtr) As Integer

    '19. Abort Coding
    Private Declare Function AbortCoding Lib "UniC10_Plugin.dll" () As Integer

    '20. Get Loaded Commission Trans type
    Private Declare Function GetLoadedCommissionTransType Lib "UniC10_Plugin.dll" (ByRef transType As IntPtr) As Integer

    '21. Free Log
    Private Declare Function FreeLog Lib "UniC10_Plugin.dll" (ByVal logHandle As Integer) As Integer

    '22. Get Log
    Private Declare Function GetLog Lib "UniC10_Plugin.dll" (ByVal logHandle As Integer, ByRef cardUID As IntPtr, ByRef createdDate As Integer, ByRef codingResult As Byte, ByRef shortDesc As IntPtr, ByRef cardID As IntPtr, ByRef varData As IntPtr) As Integer

    '23. Get Combi Log
    Private Declare Function GetCombiLog Lib "UniC10_Plugin.dll" (ByVal logHandle As Integer, ByVal combiIndex As Byte, ByRef cardUID As IntPtr, ByRef createdDate As Integer, ByRef codingResult As Byte, ByRef shortDesc As IntPtr, ByRef cardID As IntPtr, ByRef varData As IntPtr) As Integer

    '24. Get Connected Comport
    Private Declare Function GetConnectedComPort Lib "UniC10_Plugin.dll" (ByRef comport As Byte) As Integer

    '25. Load Read Definition
    Private Declare Function LoadReadDefinition Lib "UniC10_Plugin.dll" (ByVal readDefFile As IntPtr) As Integer

    '26. Read Card
    Private Declare Function ReadCard Lib "UniC10_Plugin.dll" (ByRef readData As IntPtr) As Integer


    ''' <summary>
    ''' Set by UpdateReaderConnection from the plugin's connection code.
    ''' </summary>
    Private lConnectionState As String = ""
    ''' <summary>
    ''' Both coding counters are reset to zero at the start of each PrepareCoding call.
    ''' </summary>
    Private lastCodingSteps As Integer = 0
    Private currentCodingSteps As Integer = 0
    Private numCommissions As Integer = 0
    ''' <summary>
    ''' Filled by CardReaderNames together with ExistingReaderCount, so the two always hold the same
    ''' array and its length.
    ''' </summary>
    Private ExistingReaders() As String = {}
    Private ExistingReaderCount As Integer = 0
    Private pbCoding As Integer = 0
    ''' <summary>
    ''' Cached plugin version text. The constructor, MadaVersion, info and MADASerial all fill it.
    ''' MADASerial relies on it being non-blank before it tries to read a card.
    ''' </summary>
    Private DLLVersionSTR As String = ""

    ''' <summary>
    ''' Holds the first error message recorded since construction. Later failures are dropped while
    ''' it is non-blank, and reading LastError does not clear it.
    ''' </summary>
    Private _LastError As String = ""
    ''' <summary>
    ''' Cached reader name. A blank value means either "not loaded yet" or "none stored", so the
    ''' getter rereads the settings file whenever it is blank.
    ''' </summary>
    Private _useReader As String = ""

    ''' <summary>
    ''' Settings-file object. It stays Nothing when the install directory or UserPass.ini is
    ''' missing, and Disconnect sets it back to Nothing. Callers reach it only under On Error Resume
    ''' Next, so reads and writes through a Nothing reference fail silently.
    ''' </summary>
    Private ini As INIDatei = Nothing
    ''' <summary>
    ''' Install directory with a trailing backslash, or blank when it could not be resolved. IniPath
    ''' is blank unless UserPass.ini exists in that directory.
    ''' </summary>
    Private ProgDir As String = ""
    Private IniPath As String = ""

    ''' <summary>
    ''' A value of -1 means the port is unknown or has not been read from the settings file yet.
    ''' </summary>
    Private _LastUsedComPort As Integer = -1

    ''' <summary>
    ''' Loads the last successful COM port lazily from key LastUsedComPort in section Mada, using
    ''' "-1" as the default. While the cached value is -1, every read goes back to the file. For
    ''' example, a stored "3" is cached as 3 and later reads skip the file.
    ''' </summary>
    Private ReadOnly Property LastUsedComPort() As Integer
        Get
            'no errors
            On Error Resume Next
            If _LastUsedComPort = -1 Then
                OpenIni()
                ' Clearing first makes Err.Number reflect only the read and the CInt conversion. A
                ' non-numeric stored value therefore falls back to -1 instead of keeping a partial
                ' result.
                Err.Clear()
                _LastUsedComPort = CInt(ini.WertLesen("Mada", "LastUsedComPort", "-1", 1024))
                If Err.Number <> 0 Then
                    _LastUsedComPort = -1
                End If
            End If
            LastUsedComPort = _LastUsedComPort
        End Get
    End Property


    ''' <summary>
    ''' Reader name used by Connect when no explicit reader is given. The getter reads the
    ''' Mada/ReaderName key only while the cache is blank. The setter trims the value and always
    ''' writes it, storing "none" for blank input so the key exists in the file.
    ''' </summary>
    Public Property UseReaderName() As String
        Get
            'no errors
            On Error Resume Next
            If Trim(_useReader) = "" Then
                OpenIni()
                _useReader = ini.WertLesen("Mada", "ReaderName", "", 1024)
                ' A missing or empty key gets "none" written, so the file always records an
                ' explicit choice after the first read.
                If Trim(_useReader) = "" Then
                    ini.WertSchreiben("Mada", "ReaderName", "none")
                End If
                ' The comparison ignores case and surrounding spaces: a stored " None " is mapped
                ' to "", meaning "no preferred reader".
                If LCase(Trim(_useReader)) = "none" Then
                    _useReader = ""
                End If
            End If
            UseReaderName = _useReader
        End Get
        Set(ByVal Value As String)
            'no errors
            On Error Resume Next
            Value = Trim(Value)
            _useReader = Value
            OpenIni()
            If Trim(Value) = "" Then
                'save 'none'
                ini.WertSchreiben("Mada", "ReaderName", "none")
            Else
                'save 'value'
                ini.WertSchreiben("Mada", "ReaderName", Value)
            End If
        End Set
    End Property


    ''' <summary>
    ''' Fetches the plugin version once and caches it in DLLVersionSTR. Later reads return the cache
    ''' without calling the plugin. If the fetch fails, the cache stays blank and the next read
    ''' tries again.
    ''' </summary>
    Public ReadOnly Property MadaVersion() As String
        Get
            'no errors
            On Error Resume Next
            Dim tmpVerP As IntPtr
            If Trim(DLLVersionSTR) = "" Then
                Err.Clear()
                ' The returned pointer is copied into a managed string before FreeWideChar
                ' releases it.
                tmpVerP = GetDLLVersion()
                DLLVersionSTR = Marshal.PtrToStringUni(tmpVerP)
                FreeWideChar(tmpVerP)
            End If
            MadaVersion = DLLVersionSTR

            Err.Clear()
            MadaVersion = DLLVersionSTR
        End Get
    End Property

    ''' <summary>
    ''' Returns the message recorded by the first failure since construction, or blank if nothing
    ''' has failed.
    ''' </summary>
    Public ReadOnly Property LastError() As String
        Get
            'no errors
            On Error Resume Next
            Err.Clear()
            LastError = _LastError
        End Get
    End Property
    ''' <summary>
    ''' Builds the settings-file path from the install path. The directory must exist, a trailing
    ''' backslash is added if missing, and UserPass.ini must exist in it. For example, "C:\App"
    ''' becomes "C:\App\UserPass.ini". If any check fails, ini is left Nothing and callers carry on
    ''' with their defaults.
    ''' </summary>
    Private Sub OpenIni()
        'no errors
        On Error Resume Next
        If ini Is Nothing Then
            If ProgDir = "" Then
                ProgDir = PlainHelper.GetInstallPath()
                If ProgDir <> "" Then
                    If Not (IO.Directory.Exists(ProgDir)) Then
                        ProgDir = ""
                    End If
                End If
                If ProgDir <> "" Then
                    If Right(ProgDir, 1) <> "\" Then
                        ProgDir = ProgDir & "\"
                    End If
                End If
                If ProgDir <> "" Then
                    IniPath = ProgDir & "UserPass.ini"
                    If Not (IO.File.Exists(IniPath)) Then
                        IniPath = ""
                    End If
                End If
            End If
            If IniPath <> "" Then
                ini = New INIDatei(IniPath)
            End If
        End If
        Err.Clear()
    End Sub

    ''' <summary>
    ''' Only opens the settings file. The plugin version is fetched lazily by MadaVersion, info or
    ''' MADASerial.
    ''' </summary>
    Public Sub New()
        MyBase.New()

        _LastError = ""
        OpenIni()
        Err.Clear()
    End Sub

    ''' <summary>
    ''' Fetches the plugin version at construction and writes it to DLL_Version only when it is
    ''' non-blank. Otherwise DLL_Version is left unchanged and the failure is recorded in
    ''' _LastError. COM activation uses only the parameterless constructor, so this overload serves
    ''' .NET callers.
    ''' </summary>
    Public Sub New(ByRef DLL_Version As String)
        MyBase.New()

        'no errors
        On Error Resume Next
        Dim p1 As IntPtr = IntPtr.Zero
        _LastError = ""
        OpenIni()
        Err.Clear()
        ' The version string is copied before the pointer is freed. Err.Number then shows whether
        ' any of the three plugin calls raised an error.
        p1 = GetDLLVersion()
        DLLVersionSTR = Marshal.PtrToStringUni(p1)
        FreeWideChar(p1)
        If Err.Number = 0 Then
            If Trim(DLLVersionSTR) <> "" Then
                DLL_Version = DLLVersionSTR
            Else
                If Trim(_LastError) = "" Then
                    _LastError = "Error receiving DLL Version"
                End If
            End If
        Else
            If Trim(_LastError) = "" Then
                _LastError = "Error receiving DLL Version: " + Err.Description
            End If
        End If
        Err.Clear()
    End Sub

    ''' <summary>
    ''' Releases the plugin's reader connection and drops the settings-file reference. MADASerial
    ''' calls this on every exit path, so each serial read starts from a fresh connection.
    ''' </summary>
    Public Sub Disconnect() Implements iMada.Disconnect
        'no errors
        On Error Resume Next
        DisconnectReader()
        ini = Nothing
        Err.Clear()
    End Sub

    ''' <summary>
    ''' Maps the plugin's connection code to display text. Code 0 is connected, 1 is not connected,
    ''' and 2 is not connected with autoconnect. Any other code is treated as not connected.
    ''' </summary>
    Private Sub UpdateReaderConnection()
        'no errors
        On Error Resume Next
        Select Case CheckReaderConnection()
            Case 0
                lConnectionState = "Connected"
            Case 1
                lConnectionState = "Not connected"
            Case 2
                lConnectionState = "Not connected, autoconnect"
            Case Else
                lConnectionState = "Not connected"
        End Select
        Err.Clear()
    End Sub

    ''' <summary>
    ''' Asks the plugin which COM port is in use. It returns that port when the call reports 0
    ''' without raising, and -1 otherwise. A raised error's description is recorded only if no
    ''' earlier error exists.
    ''' </summary>
    Private ReadOnly Property usedCOMPort() As Integer
        Get
            'no errors
            On Error Resume Next
            Dim tmpRV As Integer = -1
            Dim comport As Byte = 0
            Err.Clear()
            tmpRV = GetConnectedComPort(comport)
            If tmpRV = 0 And Err.Number = 0 Then
                usedCOMPort = comport
                Exit Property
            End If
            If Err.Number <> 0 Then
                If Trim(Err.Description) <> "" Then
                    If Trim(_LastError) = "" Then
                        _LastError = Err.Description
                    End If
                End If
            End If
            usedCOMPort = -1
        End Get
    End Property


    ''' <summary>
    ''' Reads the card through the loaded read definition and returns the text with all spaces, line
    ''' feeds, carriage returns and Chr(2) characters removed. For example, "04 A1 B2" followed by
    ''' vbCrLf becomes "04A1B2". An empty result means nothing usable was read.
    ''' </summary>
    Private Function ReadCard() As String
        'no errors
        On Error Resume Next
        Dim s As String = ""
        Dim res As IntPtr = IntPtr.Zero
        Err.Clear()
        ' Passing one IntPtr argument binds this call to the plugin's ReadCard declaration, not to
        ' this parameterless function.
        ReadCard(res)
        s = Marshal.PtrToStringUni(res)
        If Err.Number <> 0 Then
            If Trim(_LastError) = "" Then
                _LastError = "Error in ReadCard: " & Err.Description
            End If
        End If
        s = Replace(s, " ", "")
        s = Replace(s, vbLf, "")
        s = Replace(s, vbCr, "")
        ' Chr(2) is the separator the plugin uses in its string lists, so any leftover separators
        ' are stripped from the serial.
        s = Replace(s, Chr(2), "")
        ' The pointer is freed only after its text has been copied into s.
        FreeWideChar(res)
        ReadCard = s
        Err.Clear()
    End Function
    ''' <summary>
    ''' Splits the plugin's reader list, in which every name is terminated by Chr(2). "AUTOCONNECT"
    ''' is placed first as soon as one terminator is seen. For example, "A" &amp; Chr(2) &amp; "B"
    ''' &amp; Chr(2) gives {"AUTOCONNECT", "A", "B"}. An empty list gives an empty array, and text
    ''' after the last terminator is dropped.
    ''' </summary>
    Private Function CardReaderNames() As String()
        'no errors
        On Error Resume Next
        Dim singleRN As String = ""
        Dim resultSTR As String = ""
        Dim data As IntPtr = IntPtr.Zero
        Dim tmpRV() As String = {}
        Dim p1 As IntPtr = IntPtr.Zero
        Dim tempVersionStr As String = ""
        Dim autoPut As Boolean = False
        Err.Clear()
        GetRegisteredReaderNames(data)
        resultSTR = Marshal.PtrToStringUni(data)
        If Err.Number <> 0 Then
            If Trim(_LastError) = "" Then
                _LastError = "Error in GetRegisteredReaderNames: " & Err.Description
            End If
            ' When the plugin call fails, the result falls back to {"AUTOCONNECT"} alone, so
            ' callers still get one usable entry.
            autoPut = True
            Array.Resize(tmpRV, 1)
            tmpRV(tmpRV.Length - 1) = "AUTOCONNECT"
        Else
            Dim c As Char
            For Each c In resultSTR
                If c = Chr(2) Then
                    If autoPut = False Then
                        autoPut = True
                        Array.Resize(tmpRV, 1)
                        tmpRV(tmpRV.Length - 1) = "AUTOCONNECT"
                    End If
                    Array.Resize(tmpRV, tmpRV.Length + 1)
                    tmpRV(tmpRV.Length - 1) = singleRN
                    singleRN = ""
                Else
                    singleRN = singleRN & c
                End If
            Next
        End If
        FreeWideChar(data)
        ExistingReaderCount = tmpRV.Length
        ExistingReaders = tmpRV
        p1 = GetDLLVersion()
        tempVersionStr = Marshal.PtrToStringUni(p1)
        FreeWideChar(p1)
        CardReaderNames = tmpRV
        Err.Clear()
    End Function
    ''' <summary>
    ''' Loads the coding XML into the plugin, which also validates it and searches for a card. It
    ''' returns True only when the plugin reports 0. Unlike its neighbours, it has no On Error
    ''' Resume Next, so an exception here propagates to the caller.
    ''' </summary>
    Private Function PrepareCoding(ByVal edXMLFileName As String) As Boolean
        lastCodingSteps = 0
        pbCoding = 0
        ' Forward slashes in the path are replaced with Chr(2) before the path is marshalled. For
        ' example, "C:/x/y.xml" is sent as "C:", Chr(2), "x", Chr(2), "y.xml".
        Dim xmlFilePtr As IntPtr = Marshal.StringToHGlobalUni(edXMLFileName.Replace("/", Chr(2)))
        Dim evtProc As IntPtr = IntPtr.Zero
        Dim parent As IntPtr = IntPtr.Zero
        Dim nSteps As Integer = 0
        Dim hasChipNo As Byte = 0
        Dim maxCardID As IntPtr = IntPtr.Zero
        Dim varData As IntPtr = IntPtr.Zero
        Dim execute As Boolean = False
        Dim cbxCustomChipNo As Boolean = False
        Dim cbxCustomExtData As Boolean = False
        Dim edMaxVal As String = ""
        Dim edVarData As String = ""
        Dim edXMLFileTrans As String = ""
        Dim edTranspType As String = ""
        Dim cardID As Integer = 0
        Dim lblAbbrevation As String = ""
        Dim params As IntPtr = IntPtr.Zero
        Dim subdata As IntPtr = IntPtr.Zero
        Dim result As Boolean = False
        If Trim(edXMLFileName) <> "" Then
            Err.Clear()
            If Not (IO.File.Exists(edXMLFileName)) Then
                edXMLFileName = ""
            End If
            Err.Clear()
        End If
        If Trim(edXMLFileName) <> "" Then
            ' Binds to the seven-argument plugin declaration.
            Dim tmpRV As Integer = PrepareCoding(xmlFilePtr, evtProc, parent, nSteps, hasChipNo, maxCardID, varData)
            If tmpRV = 0 Then
                ' A value of 1 means the commission carries a card ID. The plugin's maximum ID is
                ' then formatted as "(MAX: n)".
                If hasChipNo = 1 Then
                    execute = True
                    cbxCustomChipNo = True
                    cbxCustomExtData = True
                    edMaxVal = "(MAX: " + Marshal.PtrToStringUni(maxCardID) + ")"
                Else
                    execute = False
                    cbxCustomChipNo = False
                    cbxCustomExtData = False
                End If
                edVarData = Marshal.PtrToStringUni(varData)
                lblAbbrevation = "OK"
                result = True
            Else
                ' Known failure codes 1 to 11 get a specific text, and any other non-zero code
                ' becomes "Not OK.". The text is recorded with a prefix: code 2, for example,
                ' gives "Error in PrepareCoding: No reader connected.".
                Select Case tmpRV
                    Case 1
                        lblAbbrevation = "File not found."
                    Case 2
                        lblAbbrevation = "No reader connected."
                    Case 3
                        lblAbbrevation = "Reader cannot code commission."
                    Case 4
                        lblAbbrevation = "License invalid."
                    Case 5
                        lblAbbrevation = "CRC validation failed."
                    Case 6
                        lblAbbrevation = "File deprecated."
                    Case 7
                        lblAbbrevation = "Transponder type unknown."
                    Case 8
                        lblAbbrevation = "Commission file invalid."
                    Case 9
                        lblAbbrevation = "Commission has external data source fields."
                    Case 10
                        lblAbbrevation = "Combi commission with duplicate transponder type."
                    Case 11
                        lblAbbrevation = "Could not autoconnect reader."
                    Case Else
                        lblAbbrevation = "Not OK."
                End Select
                If (Trim(_LastError) = "") And (Trim(lblAbbrevation) <> "") And (Trim(lblAbbrevation) <> "OK") Then
                    _LastError = "Error in PrepareCoding: " & lblAbbrevation
                End If
            End If
            ' All three buffers are released after the plugin call, on success and on failure
            ' alike.
            Marshal.FreeHGlobal(xmlFilePtr)
            FreeWideChar(maxCardID)
            FreeWideChar(varData)
        Else
            If Trim(_LastError) = "" Then
                _LastError = "No XML File defined"
            End If
        End If
        Err.Clear()
        PrepareCoding = result
    End Function

    ''' <summary>
    ''' Returns "(PCSC)" only when the plugin reports 1 for this reader name. Any other value,
    ''' including the default 0 left by a failed call, yields "(RS232)".
    ''' </summary>
    Private Function UpdateIsPCSCLabel(ByVal ReaderNameSTR As String) As String
        'no errors
        On Error Resume Next
        Dim tmpRN As IntPtr = Marshal.StringToHGlobalUni(ReaderNameSTR)
        Dim tmpRV As Integer = IsPCSCReader(tmpRN)
        If tmpRV = 1 Then
            UpdateIsPCSCLabel = "(PCSC)"
        Else
            UpdateIsPCSCLabel = "(RS232)"
        End If
        Marshal.FreeHGlobal(tmpRN)
        Err.Clear()
    End Function
    ''' <summary>
    ''' Chooses the connection attempts. Explicit reader or port arguments go straight to
    ''' Connect_old. Without them, the saved reader is tried through "AUTOCONNECT:" plus its name.
    ''' For example, with saved reader "R1" and last port 3, it tries ("AUTOCONNECT:R1", "3") and
    ''' then ("AUTOCONNECT:R1", ""). With no saved reader, plain autoconnect is attempted, and
    ''' attempted a second time if the first fails.
    ''' </summary>
    Private Function Connect(Optional ByVal cbReaderNames As String = "", Optional ByVal edComPort As String = "") As Boolean
        'no errors
        On Error Resume Next
        Dim connected As Boolean = False
        Dim usedReaderName As String = UseReaderName
        ' A reader name that is blank, "AUTOCONNECT" or "none", in any case and with no port,
        ' counts as "no explicit choice".
        If (UCase(Trim(cbReaderNames)) = "" Or UCase(Trim(cbReaderNames)) = "AUTOCONNECT" Or LCase(Trim(cbReaderNames)) = "none") And Trim(edComPort) = "" Then
            If Trim(usedReaderName) = "" Or Trim(LCase(usedReaderName)) = "none" Then
                connected = Connect_old(cbReaderNames)
            End If

            If connected = False Then
                If Trim(usedReaderName) <> "" And Trim(LCase(usedReaderName)) <> "none" Then
                    ' The saved port is tried first, with a fall back to port detection, so a
                    ' reader moved to another port still connects.
                    If LastUsedComPort > -1 Then
                        connected = Connect_old("AUTOCONNECT:" & usedReaderName, CStr(LastUsedComPort))
                        If connected = False Then
                            connected = Connect_old("AUTOCONNECT:" & usedReaderName, "")
                        End If
                    Else
                        connected = Connect_old("AUTOCONNECT:" & usedReaderName, "")

                    End If
                Else
                    connected = Connect_old("", "")
                End If
            End If
            Connect = connected
        Else
            Connect = Connect_old(cbReaderNames, edComPort)
        End If
        Err.Clear()
    End Function
    ''' <summary>
    ''' Makes one connection attempt. A blank name becomes "AUTOCONNECT", and blank port text leaves
    ''' the port byte at 0. Non-numeric port text, or a value outside 0 to 255, makes Convert.ToByte
    ''' throw into the Catch, which records "Error in ConnectReader:" with the exception message. A
    ''' return of 0 counts as success only when the connection check then reports 0 or 2.
    ''' </summary>
    Private Function Connect_old(Optional ByVal cbReaderNames As String = "", Optional ByVal edComPort As String = "") As Boolean
        Dim connected As Boolean = False
        Try
            Dim comportByte As Byte = 0
            If Trim(cbReaderNames) = "" Then
                cbReaderNames = "AUTOCONNECT"
            End If
            If Trim(edComPort) <> "" Then
                comportByte = Convert.ToByte(edComPort)
            End If
            Dim readNamePtr As IntPtr = Marshal.StringToHGlobalUni(cbReaderNames)
            ' The reader name is passed with baud rate 0, and stop bits, data bits and parity all
            ' set to 255.
            Dim connectionState As Integer = ConnectReader(readNamePtr, comportByte, 0, 255, 255, 255)
            Marshal.FreeHGlobal(readNamePtr)
            Select Case connectionState
                Case 0 'Successfull
                    ' Or evaluates both sides, so the connection check runs twice here even when
                    ' the first call returns 0.
                    If CheckReaderConnection() = 0 Or CheckReaderConnection() = 2 Then
                        connected = True
                    End If
                Case 1 'Reader Name Invalid
                    If Trim(_LastError) = "" Then
                        _LastError = "Invalid reader name"
                    End If
                Case 2 'Connection Error
                    If Trim(_LastError) = "" Then
                        _LastError = "Unable to connect"
                    End If
            End Select
        Catch ex As Exception
            If Trim(_LastError) = "" Then
                _LastError = "Error in ConnectReader: " & ex.Message
            End If
        End Try
        Connect_old = connected
    End Function

    ''' <summary>
    ''' Makes sure the version is cached by going through MadaVersion, then always returns 1,
    ''' whether or not the version was obtained.
    ''' </summary>
    Public Function info() As Integer Implements iMada.info
        'no errors
        On Error Resume Next
        If Trim(DLLVersionSTR) = "" Then
            DLLVersionSTR = MadaVersion
        End If
        Err.Clear()
        info = 1
    End Function

    ''' <summary>
    ''' Loads a read definition file that must exist on disk. Plugin code 0 gives True, and codes 1
    ''' and 2 record specific messages. Any other code returns False without a message, as does an
    ''' error raised by the call. The marshalled path is freed after the call.
    ''' </summary>
    Private Function DoLoadReadDefinition(ByVal RDXFile As String) As Boolean
        'no errors
        On Error Resume Next
        Dim result As Boolean = False
        If Trim(RDXFile) <> "" Then
            Err.Clear()
            If Not (IO.File.Exists(RDXFile)) Then
                RDXFile = ""
            End If
            Err.Clear()
        End If
        If RDXFile = "" Then
            If Trim(_LastError) = "" Then
                _LastError = "Error in LoadReadDefinition: NO RDX File"
            End If
        End If
        If RDXFile <> "" Then
            If IO.File.Exists(RDXFile) Then
                Err.Clear()
                Dim tmp As IntPtr = Marshal.StringToHGlobalUni(RDXFile)
                Dim tmpRV As Integer = LoadReadDefinition(tmp)
                If Err.Number = 0 Then
                    Select Case tmpRV
                        Case 0
                            result = True
                        Case 1
                            result = False
                            If Trim(_LastError) = "" Then
                                _LastError = "Error in LoadReadDefinition: RDX File not found"
                            End If
                        Case 2
                            result = False
                            If Trim(_LastError) = "" Then
                                _LastError = "Error in LoadReadDefinition: File is no valid read definition file"
                            End If
                    End Select
                Else
                    If Trim(_LastError) = "" Then
                        _LastError = "Error in LoadReadDefinition: " & Err.Description
                    End If
                End If
                Marshal.FreeHGlobal(tmp)
            End If
        End If
        Err.Clear()
        DoLoadReadDefinition = result
    End Function

    ''' <summary>
    ''' Main entry point. It refreshes the version, checks that both files exist, then connects,
    ''' prepares coding with the XML, loads the RDX definition and reads the card, in that order.
    ''' Each step runs only if the previous one succeeded. The result stays Nothing unless ReadCard
    ''' ran, so callers should check LastError when they get no serial.
    ''' </summary>
    Public Function MADASerial(ByVal XMLFile As String, ByVal RDXFile As String) As String Implements iMada.MADASerial
        'no errors
        On Error Resume Next
        Dim result As String
        Dim errStr As String = ""
        Dim tmpVerP As IntPtr = IntPtr.Zero
        Dim tmpVerSTR As String = ""
        Err.Clear()
        tmpVerP = GetDLLVersion()
        tmpVerSTR = Marshal.PtrToStringUni(tmpVerP)
        FreeWideChar(tmpVerP)
        ' The version call also serves as a probe that the plugin loads. On failure the version
        ' cache keeps any earlier value, and the check before connecting is made against that
        ' cache.
        If Err.Number <> 0 Or tmpVerSTR = "" Then
            If Trim(_LastError) = "" Then
                _LastError = "Error in MADASerial: Could not get DLL Version" & Err.Description
            End If
        End If
        Err.Clear()
        If Trim(tmpVerSTR) <> "" Then
            DLLVersionSTR = tmpVerSTR
        End If
        ' Missing files are blanked here, so the combined check below turns "file not found" into
        ' the "XML or RDX not defined" message.
        If Trim(XMLFile) <> "" Then
            Err.Clear()
            If Not (IO.File.Exists(XMLFile)) Then
                XMLFile = ""
            End If
            Err.Clear()
        End If
        If Trim(RDXFile) <> "" Then
            Err.Clear()
            If Not (IO.File.Exists(RDXFile)) Then
                RDXFile = ""
            End If
            Err.Clear()
        End If
        If Trim(DLLVersionSTR) <> "" And Err.Number = 0 And Trim(XMLFile) <> "" And Trim(RDXFile) <> "" Then
            Err.Clear()
            'connect
            If Connect("", "") Then
                'prepare coding
                If Err.Number = 0 Then
                    If PrepareCoding(XMLFile) Then
                        If Err.Number = 0 Then
                            If DoLoadReadDefinition(RDXFile) Then
                                If Err.Number = 0 Then
                                    result = ReadCard()
                                    If result <> "" Then
                                        'save the used com port!
                                        _LastUsedComPort = usedCOMPort
                                        OpenIni()
                                        ini.WertSchreiben("Mada", "LastUsedComPort", CStr(_LastUsedComPort))
                                    End If
                                Else
                                    If Trim(_LastError) = "" Then
                                        _LastError = "Error in MADASerial: " & Err.Description
                                    End If
                                End If
                            Else
                                If Trim(_LastError) = "" Then
                                    _LastError = "Error in MADASerial: Could not read definition"
                                End If
                            End If
                        Else
                            If Trim(_LastError) = "" Then
                                _LastError = "Error in MADASerial: " & Err.Description
                            End If
                        End If
                    Else
                        If Trim(_LastError) = "" Then
                            _LastError = "Error in MADASerial: Could not prepare coding"
                        End If
                    End If
                Else
                    If Trim(_LastError) = "" Then
                        _LastError = "Error in MADASerial: " & Err.Description
                    End If
                End If
            Else
                If Trim(_LastError) = "" Then
                    _LastError = "Error in MADASerial: Could not connect"
                End If
            End If

        Else
            If Trim(_LastError) = "" Then
                _LastError = "Error in MADASerial: XML or RDX not defined"
            End If
        End If
        ' Disconnect runs on every path, which releases the reader and the settings-file reference
        ' before returning.
        Disconnect()
        Err.Clear()
        MADASerial = result
    End Function


End Class
