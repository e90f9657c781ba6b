' Dialog for serial-link settings: it loads the saved port string into list boxes, lets the user
' pick port, baud rate, data bits, parity, stop bits, bus protocol and bus address, and writes
' them back to TL_Mainform once a test open of the port succeeds. Port access goes straight
' through kernel32 calls on a handle kept as text in hCOMM, which OpenPort, the read and write
' helpers and ClosePort all share; ClosePort resets it to -1. The dialog's handlers open the port,
' exchange data and close it again, so OpenPort has to run before Write2Port or
' Read_String_from_Port. Read_from_Port fills bytRecvBufARR, which Read_String_from_Port then
' decodes. Verbindungschnelltest sends a probe for the chosen protocol and returns a short code
' that ButtonTest_Click turns into a status message.
Option Explicit On

Imports System.Text
Imports System.Runtime.InteropServices

Public Class SBasisDiag

    ''' <summary>
    ''' Index 0 of the baud list.
    ''' </summary>
    Const min_baudrate As Short = 300

    Public Sub New()
        MyBase.New()
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' Working copy of the selected protocol index. Only ButtonOK_Click copies it into
    ''' TL_Mainform.Global_Busprotokoll, so closing with Cancel discards protocol changes.
    ''' </summary>
    Public ZW_Busprotokoll As Short
    ''' <summary>Index of ListBox_Busprotocol, ZW_Busprotokoll and TL_Mainform.Global_Busprotokoll.</summary>
    Public Enum Busprotocol As Short
        Stx_etx = 0
        ModBus = 1
        profibus = 2
    End Enum
    <StructLayout(LayoutKind.Sequential, Pack:=1)>
    Private Structure DCB_alt
        Private DCBlength As Integer
        Private BaudRate As Integer
        Private Bits1 As Integer
        Private wReserved As Short
        Private XonLim As Short
        Private XoffLim As Short
        Private ByteSize As Byte
        Private Parity As Byte
        Private StopBits As Byte
        Private XonChar As Byte
        Private XoffChar As Byte
        Private ErrorChar As Byte
        Private EofChar As Byte
        Private EvtChar As Byte
        Private wReserved2 As Short
    End Structure

    ''' <summary>
    ''' Buffer passed by reference through GetCommState, BuildCommDCB and SetCommState in OpenPort.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, Pack:=1)>
    Private Structure DCB
        Private DCBlength As Integer
        Private BaudRate As Integer
        Private fBinary As Integer
        Private fParity As Integer
        Private fOutxCtsFlow As Integer
        Private fOutxDsrFlow As Integer
        Private fDtrControl As Integer
        Private fDsrSensitivity As Integer
        Private fTXContinueOnXoff As Integer
        Private fOutX As Integer
        Private fInX As Integer
        Private fErrorChar As Integer
        Private fNull As Integer
        Private fRtsControl As Integer
        Private fAbortOnError As Integer
        Private fDummy2 As Integer
        Private wReserved As Short
        Private XonLim As Short
        Private XoffLim As Short
        Private ByteSize As Byte
        Private Parity As Byte
        Private StopBits As Byte
        Private XonChar As Char
        Private XoffChar As Char
        Private ErrorChar As Char
        Private EofChar As Char
        Private EvtChar As Char
        Private wReserved1 As Short
    End Structure

    ''' <summary>
    ''' Filled only by comSetTimeout before it is handed to SetCommTimeouts.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, Pack:=1)>
    Private Structure COMMTIMEOUTS
        Dim ReadIntervalTimeout As Integer
        Dim ReadTotalTimeoutMultiplier As Integer
        Dim ReadTotalTimeoutConstant As Integer
        Dim WriteTotalTimeoutMultiplier As Integer
        Dim WriteTotalTimeoutConstant As Integer
    End Structure
    Declare Sub Beep Lib "kernel32.dll" (ByVal toner As Short, ByVal dauer As Short)

    Private Declare Function SetCommState Lib "kernel32.dll" (ByVal hCommDev As Integer, ByRef lpDCB As DCB) As Integer
    Private Declare Function GetCommState Lib "kernel32.dll" (ByVal hCommDev As Integer, ByRef lpDCB As DCB) As Integer
    Private Declare Auto Function BuildCommDCB Lib "kernel32.dll" (ByVal lpDef As String, ByRef lpDCB As DCB) As Integer
    Private Declare Function SetupComm Lib "kernel32.dll" (ByVal hFile As Integer, ByVal dwInQueue As Integer, ByVal dwOutQueue As Integer) As Integer
    Private Declare Function SetCommTimeouts Lib "kernel32.dll" (ByVal hFile As Integer, ByRef lpCommTimeouts As COMMTIMEOUTS) As Integer
    Private Declare Function GetCommTimeouts Lib "kernel32.dll" (ByVal hFile As Integer, ByRef lpCommTimeouts As COMMTIMEOUTS) As Integer
    Private Declare Function ClearCommError Lib "kernel32.dll" (ByVal hFile As Integer, ByVal lpErrors As Integer, ByVal l As Integer) As Integer
    Private Declare Function PurgeComm Lib "kernel32.dll" (ByVal hFile As Integer, ByVal dwFlags As Integer) As Integer
    Private Declare Function EscapeCommFunction Lib "kernel32.dll" (ByVal hFile As Integer, ByVal ifunc As Long) As Boolean
    Private Declare Function WaitCommEvent Lib "kernel32.dll" (ByVal hFile As Integer, ByRef Mask As Integer, ByRef lpOverlap As Integer) As Integer
    Private Declare Function WriteFile Lib "kernel32.dll" (ByVal hFile As Integer, ByVal Buffer As Byte(), ByVal nNumberOfBytesToWrite As Integer, ByRef lpNumberOfBytesWritten As Integer, ByVal lpOverlapped As Integer) As Integer
    Private Declare Function ReadFile Lib "kernel32.dll" (ByVal hFile As Integer, ByVal Buffer As Byte(), ByVal nNumberOfBytesToRead As Integer, ByRef lpNumberOfBytesRead As Integer, ByVal lpOverlapped As Integer) As Integer
    Private Declare Function CreateFile Lib "kernel32.dll" (ByVal lpFileName As String, ByVal dwDesiredAccess As Integer, ByVal dwShareMode As Integer, ByVal lpSecurityAttributes As Integer, ByVal dwCreationDisposition As Integer, ByVal dwFlagsAndAttributes As Integer, ByVal hTemplateFile As Integer) As Integer
    Private Declare Function CloseHandle Lib "kernel32.dll" (ByVal hObject As Integer) As Integer
    ''' <summary>
    ''' Port handle held as a string. Every call site converts it with Val, and ClosePort writes -1
    ''' back into it so the INVALID_HANDLE_VALUE comparisons see the port as closed.
    ''' </summary>
    Public hCOMM As String
    Private Declare Function FormatMessage Lib "kernel32.dll" (ByVal dwFlags As Integer, ByVal lpSource As Integer, ByVal dwMessageId As Integer, ByVal dwLanguageId As Integer, ByVal lpBuffer As String, ByVal nSize As Integer, ByVal Arguments As Integer) As Integer

    Const PURGE_RXABORT As Integer = &H2
    Const PURGE_RXCLEAR As Integer = &H8
    Const PURGE_TXABORT As Integer = &H1
    Const PURGE_TXCLEAR As Integer = &H4
    Const GENERIC_READ As Integer = &H80000000
    Const GENERIC_WRITE As Integer = &H40000000
    Const OPEN_EXISTING As Integer = 3
    Const INVALID_HANDLE_VALUE As Integer = -1
    Const IO_BUFFER_SIZE As Integer = 1024

    ''' <summary>
    ''' Resized by each Read_from_Port call to the requested size and then decoded in full by
    ''' Read_String_from_Port, so it only ever holds the latest read.
    ''' </summary>
    Private bytRecvBufARR As Byte()


    ''' <summary>
    ''' Each ReadFile gets at most 1000 ms in total, whatever its length, because the multiplier is
    ''' 0. Writes get 10 ms per byte plus comTimeout ms. Nothing is set while no handle is recorded.
    ''' </summary>
    Private Sub comSetTimeout(ByVal comTimeout As Integer)
        Dim typCOMMTIMEOUTS As COMMTIMEOUTS

        If CInt(Val(hCOMM)) = INVALID_HANDLE_VALUE Then Exit Sub

        typCOMMTIMEOUTS.ReadIntervalTimeout = 0
        typCOMMTIMEOUTS.ReadTotalTimeoutMultiplier = 0
        typCOMMTIMEOUTS.ReadTotalTimeoutConstant = 1000
        typCOMMTIMEOUTS.WriteTotalTimeoutMultiplier = 10
        typCOMMTIMEOUTS.WriteTotalTimeoutConstant = comTimeout
        SetCommTimeouts(Val(hCOMM), typCOMMTIMEOUTS)
    End Sub

    ''' <summary>
    ''' Returns -1 when CreateFile fails or the port cannot be set up (it is closed again), otherwise 0. The port is configured from
    ''' TL_Mainform.ComPort_Set_typ after Split_ComPortsettings has handled the string.
    ''' </summary>
    Public Function OpenPort(ByVal ComPortSettings As String) As Short
        Dim lCLOSE As Integer
        Dim lRESULT As Short
        Dim lCOMMDEV As DCB
        Dim lCOMMSPEC As String
        ' Must run first, because every field used below is read from TL_Mainform.ComPort_Set_typ.
        Allgemeinefkt.Split_ComPortsettings(ComPortSettings)
        ' Open the COM port
        Try
            ' GENERIC_READ + GENERIC_WRITE adds the two flag bits to &HC0000000. Share mode 0 asks
            ' for exclusive access. The Integer handle is stored in the String hCOMM.
            hCOMM = CreateFile("COM" + TL_Mainform.ComPort_Set_typ.iPort.ToString, GENERIC_READ + GENERIC_WRITE, 0, 0, OPEN_EXISTING, 0, 0)
            ' A successful open leaves the return value at 0, the Short default, which callers
            ' treat as success.
            If CInt(Val(hCOMM)) <> INVALID_HANDLE_VALUE Then
                ' Flush the ComPort...
                lCLOSE = ClearCommError(Val(hCOMM), lRESULT, 0)
                lCLOSE = PurgeComm(Val(hCOMM), PURGE_TXCLEAR Or PURGE_RXCLEAR)

                ' Get the current DCB
                lCLOSE = GetCommState(Val(hCOMM), lCOMMDEV)

                ' Change the DCB structure to settings we want...and
                ' build a new DCB structure
                lCOMMSPEC = "BAUD=" & TL_Mainform.ComPort_Set_typ.ioSpeed & " PARITY=" & TL_Mainform.ComPort_Set_typ.ioParity & " DATA=" & TL_Mainform.ComPort_Set_typ.ioData.ToString & " STOP=" & TL_Mainform.ComPort_Set_typ.ioStop.ToString
                ' The spec string reads like "BAUD=9600 PARITY=N DATA=8 STOP=1". The DCB read just
                ' before serves as the base that BuildCommDCB edits.
                lCLOSE = BuildCommDCB(lCOMMSPEC, lCOMMDEV)

                ' And now we set the comm port to our new state.
                lCLOSE = SetCommState(Val(hCOMM), lCOMMDEV)
                lCLOSE = SetupComm(Val(hCOMM), TL_Mainform.ComPort_Set_typ.comBufferSize, TL_Mainform.ComPort_Set_typ.comBufferSize)
                ' The write timeout scales inversely with speed: 9600 baud gives 2000 ms, 19200
                ' gives 1000 and 300 gives 64000. The Double is rounded when it is passed as an
                ' Integer.
                comSetTimeout(2000 / TL_Mainform.ComPort_Set_typ.ioSpeed * 9600)
            Else
                OpenPort = -1
            End If
        Catch ex As Exception
            ' Any exception closes a handle that may already be open, then reports -1.
            ClosePort()
            OpenPort = -1
        End Try
    End Function

    ''' <summary>
    ''' Closes only when a handle is recorded. Assigning -1 to the String stores "-1", which the Val
    ''' checks read as closed, so a second call does nothing.
    ''' </summary>
    Public Sub ClosePort()

        If CInt(Val(hCOMM)) <> INVALID_HANDLE_VALUE Then
            CloseHandle(Val(hCOMM))
            hCOMM = INVALID_HANDLE_VALUE
        End If

    End Sub



    ''' <summary>
    ''' A ReadSize of 0 means 512. Returns the number of bytes read, 0 when the 1000 ms read timeout
    ''' passes with nothing received, or -1 when there is no handle, ReadFile fails or an exception
    ''' is caught.
    ''' </summary>
    Private Function Read_from_Port(ByVal ReadSize As Integer) As Short
        Dim nBytesRead As Integer
        Dim Status As Integer
        Read_from_Port = -1
        If ReadSize = 0 Then ReadSize = 512
        If CInt(Val(hCOMM)) = INVALID_HANDLE_VALUE Then
            MsgBox("ComPort is not available")
            Exit Function
        End If

        Try
            ReDim bytRecvBufARR(ReadSize - 1)
            Status = ReadFile(Val(hCOMM), bytRecvBufARR, ReadSize, nBytesRead, 0)
            If Status = 0 Then
                Read_from_Port = -1
                Exit Function
            End If
            Read_from_Port = CShort(nBytesRead)
        Catch ex As Exception

        End Try
    End Function

    ''' <summary>
    ''' Each character becomes one byte through its Asc code. Purging both queues first discards
    ''' unread input as well as pending output, so a reply has to be read after this call. On
    ''' failure it returns the count WriteFile reported, otherwise the full string length;
    ''' exceptions pass on to the caller.
    ''' </summary>
    Public Function Write2Port(ByVal Buffer As String) As Short
        Dim bytSendBufARR(0 To Buffer.Length - 1) As Byte
        Dim iCNTR As Integer
        Dim nBytesWritten As Integer
        Dim Status As Integer
        For iCNTR = 0 To Buffer.Length - 1
            bytSendBufARR(iCNTR) = CByte(Asc(Mid$(Buffer, iCNTR + 1, 1)))
        Next
        Try
            PurgeComm(Val(hCOMM), PURGE_TXCLEAR Or PURGE_RXCLEAR)
            Status = WriteFile(Val(hCOMM), bytSendBufARR, bytSendBufARR.Length, nBytesWritten, 0)
            If Status = 0 Then
                Write2Port = CShort(nBytesWritten)
                Exit Function
            End If
            Write2Port = CShort(Buffer.Length)
        Catch ex As Exception
            Throw
        End Try
    End Function


    ''' <summary>
    ''' The saved string is read field by field. IndexOf gives the zero-based comma position, which
    ''' equals the field length for Mid$, and Mid$ from Commapos + 2 starts just after the comma.
    ''' "3,9600,8,N,1,512" yields port 3, 9600 baud, 8 data bits, parity N and stop 1. A comma is
    ''' required after the stop-bit field.
    ''' </summary>
    Private Sub SBasisDiag_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim Settings As String
        Dim Commapos As Integer
        Dim Port As Short
        Dim Baud As Integer
        Dim dBits As Short
        Dim Parity As String
        Dim Stop1 As Short

        Settings = TL_Mainform.ComPort_Settings
        Commapos = Settings.IndexOf(",")
        Port = CShort(Mid$(Settings, 1, Commapos))
        Settings = Mid$(Settings, Commapos + 2)
        Commapos = Settings.IndexOf(",")
        Baud = CInt(Mid$(Settings, 1, Commapos))
        Settings = Mid$(Settings, Commapos + 2)
        Commapos = Settings.IndexOf(",")
        dBits = CInt(Mid$(Settings, 1, Commapos))
        Settings = Mid$(Settings, Commapos + 2)
        Commapos = Settings.IndexOf(",")
        Parity = Mid$(Settings, 1, Commapos)
        Settings = Mid$(Settings, Commapos + 2)
        Commapos = Settings.IndexOf(",")
        Stop1 = CInt(Mid$(Settings, 1, Commapos))
        ' TopIndex serves as the selection throughout, with positions that mirror
        ' SerialSettings_translater. The baud index is log2(baud / 300), so 9600 gives log2(32) =
        ' 5. Port 3 sits at index 2, 8 data bits at index 1, and the parity letters N, E and O at
        ' 0, 1 and 2 via InStr.
        ListBoxPort.TopIndex = Port - 1
        ListBoxBaud.TopIndex = CInt(Math.Log(Baud / min_baudrate) / Math.Log(2))
        ListBoxStop.TopIndex = Stop1 - 1
        ListBoxDataBits.TopIndex = dBits - 7
        ListBoxParity.TopIndex = InStr("NEO", Parity) - 1
        ZW_Busprotokoll = TL_Mainform.Global_Busprotokoll
        CB_SaveModbus.Checked = TL_Mainform.Zusaetzicher_Modbus_CommEvent_Check
        TBBusAdresse.Text = TL_Mainform.Global_BusAdresse


    End Sub

    ''' <summary>
    ''' Shows the working protocol and the stored bus address again each time the second tab opens.
    ''' </summary>
    Private Sub TabControl1_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles TabControl1.SelectedIndexChanged
        If TabControl1.SelectedTab.Name = "TabPage2" Then
            Me.ListBox_Busprotocol.TopIndex = ZW_Busprotokoll
            Me.TBBusAdresse.Text = TL_Mainform.Global_BusAdresse

        End If
    End Sub


    ''' <summary>
    ''' The protocol is committed before the address check, so it stays stored even when an invalid
    ''' address stops the handler. The dialog closes only if SetPort could open the chosen port.
    ''' </summary>
    Private Sub ButtonOK_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles ButtonOK.Click
        TL_Mainform.Global_Busprotokoll = ZW_Busprotokoll
        If TBBusAdresse_Checkit() = False Then Exit Sub
        TL_Mainform.Zusaetzicher_Modbus_CommEvent_Check = CB_SaveModbus.Checked
        If SetPort(SerialSettings_translater()) Then
            Me.Close()
        End If
    End Sub

    ''' <summary>
    ''' Rebuilds the settings string from the list positions, the reverse of SBasisDiag_Load; the
    ''' argument is overwritten at once. Baud index 5 gives 300 * 2^5 = 9600, data index 1 gives 8,
    ''' parity index 2 gives O and stop index 0 gives 1. The port field is the list item's text, and
    ''' the buffer size comes from TL_Mainform.default_SIOBuffer.
    ''' </summary>
    Private Function SerialSettings_translater(Optional ByVal Testsettings As String = "") As String
        Testsettings = CStr(ListBoxPort.Items.Item(ListBoxPort.TopIndex))
        Testsettings = Testsettings & "," & CStr(min_baudrate * Math.Pow(2, ListBoxBaud.TopIndex))
        Testsettings = Testsettings & "," & CStr(ListBoxDataBits.TopIndex + 7)

        Testsettings = Testsettings & "," & Mid("NEO", ListBoxParity.TopIndex + 1, 1)
        Testsettings = Testsettings & "," & CStr(ListBoxStop.TopIndex + 1)
        Testsettings = Testsettings & "," & CStr(TL_Mainform.default_SIOBuffer)
        Return (Testsettings)
    End Function


    Private Sub ButtonCancel_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles ButtonCancel.Click
        Me.Close()
    End Sub


    Private Sub ListBoxPort_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles ListBoxPort.SelectedIndexChanged
        ' Puts the chosen port number in place of the saved settings' first field (up to the first
        ' comma). Index 2 with "10,9600,8,N,1,512" gives "3,9600,8,N,1,512".
        SetPort((ListBoxPort.TopIndex + 1).ToString & Mid(TL_Mainform.ComPort_Settings, InStr(TL_Mainform.ComPort_Settings, ",")))
    End Sub

    ''' <summary>
    ''' Reuses the port-list handler, so a test reopens the chosen port with the saved line
    ''' settings.
    ''' </summary>
    Private Sub Button_testPort_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles Button_testPort.Click
        ListBoxPort_SelectedIndexChanged(sender, e)
    End Sub
    ''' <summary>
    ''' The text must pass IsNumeric before Val is applied. A fraction such as 12.6 rounds to 13 in
    ''' both conversions. An accepted value is stored in TL_Mainform.Global_BusAdresse.
    ''' </summary>
    Private Function TBBusAdresse_Checkit() As Boolean
        If IsNumeric(TBBusAdresse.Text) Then

            ' Only values from 0 to 127 are accepted. Otherwise focus returns to the box and the
            ' caller stops.
            If CInt(Val(TBBusAdresse.Text)) >= 0 And CInt(Val(TBBusAdresse.Text)) < 128 Then
                TL_Mainform.Global_BusAdresse = CByte(Val(TBBusAdresse.Text))
                Return (True)
            Else
                Me.TBBusAdresse.Focus()
                Return (False)
            End If
        Else
            Me.TBBusAdresse.Focus()
            Return (False)
        End If
    End Function
    ''' <summary>
    ''' Re-runs the selection handler, applying whatever protocol TopIndex shows when the pointer
    ''' leaves the list.
    ''' </summary>
    Private Sub ListBox_Busprotocol_MouseLeave(ByVal sender As Object, ByVal e As System.EventArgs) Handles ListBox_Busprotocol.MouseLeave
        ListBox_Busprotocol_SelectedIndexChanged(sender, e)

    End Sub
    ''' <summary>
    ''' Profibus (index 2) forces 9600 baud (index 5), 8 data bits, even parity and 1 stop bit. The
    ''' other protocols reset parity to none and disable slave init. The Modbus checkbox is enabled
    ''' only for index 1, and the result becomes the working protocol.
    ''' </summary>
    Private Sub ListBox_Busprotocol_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles ListBox_Busprotocol.SelectedIndexChanged
        If ListBox_Busprotocol.TopIndex = 2 Then
            Me.ListBoxBaud.TopIndex = 5
            Me.ListBoxDataBits.TopIndex = 1
            Me.ListBoxParity.TopIndex = 1
            Me.ListBoxStop.TopIndex = 0
        Else
            Me.ListBoxParity.TopIndex = 0
            Me.Button_initSlave.Enabled = False
        End If
        If ListBox_Busprotocol.TopIndex = 1 Then
            Me.CB_SaveModbus.Enabled = True
        Else
            Me.CB_SaveModbus.Enabled = False
        End If
        ZW_Busprotokoll = CShort(Me.ListBox_Busprotocol.TopIndex)


    End Sub
    ''' <summary>
    ''' SetPort checks the settings by opening and closing the port, then Verbindungschnelltest runs
    ''' its probe on a fresh open. An ACK character or "2" counts as a live link and "3" as a
    ''' power-supply problem. Anything else, such as "1", "-1" or "fail", counts as no signal. Only
    ''' a good result enables slave init.
    ''' </summary>
    Private Sub ButtonTest_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles ButtonTest.Click
        Dim package As String
        ZW_Busprotokoll = CShort(Me.ListBox_Busprotocol.TopIndex)

        If TBBusAdresse_Checkit() = False Then Exit Sub
        If SetPort(SerialSettings_translater()) Then
            package = Verbindungschnelltest(CShort(Me.ListBox_Busprotocol.TopIndex))
            Select Case package
                Case Chr(TL_Mainform.TA_Ack)
                    Failure_Label.Text = "The connection to TA125 is Ok"
                    Button_initSlave.Enabled = True
                    Failure_Label.Visible = True
                Case "2"
                    Failure_Label.Text = "The connection to TA125 is Ok"
                    Button_initSlave.Enabled = True
                    Failure_Label.Visible = True

                Case "3"
                    Failure_Label.Text = "Power supply is not properly connected to TI125"
                    ButtonTest.Text = "Failed"
                    Button_initSlave.Enabled = False
                    Failure_Label.Visible = True

                Case Else
                    Failure_Label.Text = "No signal found from TI125"
                    Button_initSlave.Enabled = False
                    Failure_Label.Visible = True
            End Select
            ' The 4000 ms timer hides the message again. On the failure path the timer runs with
            ' whatever interval was set last.
            Timer_Displays.Interval = 4000
            Timer_Displays.Enabled = True
        Else
            Failure_Label.Text = "Serial port is not ready"
            ButtonTest.Text = "Failed"
            Button_initSlave.Enabled = False
            Failure_Label.Visible = True
        End If
        Timer_Displays.Enabled = True
    End Sub

    ''' <summary>
    ''' Works as a one-shot: it disables itself first, then restores the captions that the test, set
    ''' and init handlers changed.
    ''' </summary>
    Private Sub Timer_Displays_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer_Displays.Tick
        'Text des Busy lables löschen
        Timer_Displays.Enabled = False
        ButtonTest.Text = "Test"
        Button_protokoll_aktivieren.Text = "Set"
        Button_initSlave.Text = "Init Profibus"
        Failure_Label.Visible = False

    End Sub

    ''' <summary>
    ''' Applies the protocol rules at once and shows "Setting .." for 500 ms, until the timer
    ''' restores the caption.
    ''' </summary>
    Private Sub Button_protokoll_aktivieren_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button_protokoll_aktivieren.Click
        ListBox_Busprotocol_SelectedIndexChanged(sender, e)
        Button_protokoll_aktivieren.Text = "Setting .."
        Timer_Displays.Interval = 500
        Timer_Displays.Enabled = True
    End Sub

    ''' <summary>
    ''' Any open handle is closed first, so the same port can be opened again. The settings are
    ''' stored in TL_Mainform.ComPort_Settings only after a successful open. The label shows the
    ''' text before the first comma, which is the port, and the port is then closed again.
    ''' </summary>
    Private Function SetPort(ByVal PortSettings As String) As Boolean

        ClosePort()
        If OpenPort(PortSettings) = INVALID_HANDLE_VALUE Then
            lbCCommAntwort.Text = "not ready"
            Return (False)
        End If

        TL_Mainform.ComPort_Settings = PortSettings
        lbCCommAntwort.Text = "Port " & Mid$(PortSettings, 1, InStr(PortSettings, ",") - 1) & " OK"
        ClosePort()
        Return (True)
    End Function

    ''' <summary>
    ''' A count of 0 (a timeout) yields "1" and -1 yields the error text. Otherwise the whole buffer
    ''' is decoded with Encoding.Default, including positions that no byte was read into.
    ''' </summary>
    Public Function Read_String_from_Port(ByVal Zeichenanzahl As Integer) As String
        Dim count As Short
        count = Read_from_Port(Zeichenanzahl)

        If count > 0 Then
            Read_String_from_Port = Encoding.Default.GetString(bytRecvBufARR)
        ElseIf count = -1 Then
            Read_String_from_Port = "ComPort is not available"
        Else
            Read_String_from_Port = "1"
        End If
    End Function


    ''' <summary>
    ''' Works only for Profibus. It runs the quick test first, which opens and closes the port
    ''' itself. It then reopens the port and sends four telegrams in fixed order: diagnosis request,
    ''' parameters, configuration and final diagnosis, each followed by a 20-byte read. Only the
    ''' last reply is checked: characters 19 and 20 of its hex form must be "00".
    ''' </summary>
    Public Sub Button_initSlave_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles Button_initSlave.Click
        Dim Antwort As String
        If ZW_Busprotokoll = Busprotocol.profibus Then
            Verbindungschnelltest(ZW_Busprotokoll)
            ' OpenPort returns -1 only on failure, which matches INVALID_HANDLE_VALUE.
            If OpenPort(TL_Mainform.ComPort_Settings) = INVALID_HANDLE_VALUE Then Exit Sub
            ' Send Diagnoseabfrage
            Write2Port(Profibus.makeDiagnoseAnforderung(TL_Mainform.Global_BusAdresse))

            Antwort = Read_String_from_Port(20)
            'Send Parameter 
            Write2Port(Profibus.makeSlaveParametrieren(TL_Mainform.Global_BusAdresse))

            Antwort = Read_String_from_Port(20)
            'Send Konfigurieren 
            Write2Port(Profibus.makeSlaveKonfigurieren(TL_Mainform.Global_BusAdresse))

            Antwort = Read_String_from_Port(20)
            'Send Abschluss Diagnose
            Write2Port(Profibus.makeAbschlussDiagnoseAnforderung(TL_Mainform.Global_BusAdresse))

            Antwort = Read_String_from_Port(20)
            ClosePort()
            If Mid$(Allgemeinefkt.DecString2HexString(Antwort), 19, 2) = "00" Then
                Button_initSlave.Text = "Slave ready"
            Else
                Button_initSlave.Text = "Failed"
            End If
            Timer_Displays.Interval = 2000
            Timer_Displays.Enabled = True
        Else
            MsgBox("Procedure works only if profibus protokoll is selected")
        End If

    End Sub
    ''' <summary>
    ''' Opens the port with the saved settings and sends the probe for the given protocol. It closes
    ''' the port before returning its result code; Exit Select also leads there.
    ''' </summary>
    Public Function Verbindungschnelltest(ByVal BusTyp As Short) As String
        'Überprüfung ob TI125 vorhanden

        Dim package As String = "-1"
        Dim receivedPackage As String
        Dim antwort As String
        Dim t_ready As Date
        Dim wartezeit As Short
        OpenPort(TL_Mainform.ComPort_Settings)

        Select Case BusTyp

            Case Busprotocol.Stx_etx
                Write2Port(Chr(22))

                ' Waits 80 bit times in milliseconds. At 9600 baud, 1/9600*80*1000 is about 8.33,
                ' stored as 8; at 300 baud it is 267. DoEvents keeps the form responsive during
                ' the busy wait.
                wartezeit = CShort(1 / TL_Mainform.ComPort_Set_typ.ioSpeed * 8 * 10 * 1000)

                t_ready = Now.AddMilliseconds(wartezeit)
                Do
                    Application.DoEvents()
                Loop Until Now > t_ready

                ' One byte is read back, and the caller compares it with the ACK character.
                package = Read_String_from_Port(1)

            Case Busprotocol.ModBus

                package = Modbus_fkt.GetModBusStr(Modbus_Testzeichen)
                Write2Port(package)
                receivedPackage = Read_String_from_Port(20)
                ' Characters 3 and 4 of the hex form pick the outcome. "10" counts as success,
                ' "90" and "83" return characters 5 and 6 of the raw reply, and anything else
                ' gives "fail".
                antwort = Mid$(Allgemeinefkt.DecString2HexString(receivedPackage), 3, 2)
                Select Case antwort
                    Case "10"
                        package = Chr(TL_Mainform.TA_Ack)
                    Case "90"
                        package = Mid$(receivedPackage, 5, 2)
                    Case "83"
                        package = Mid$(receivedPackage, 5, 2)
                    Case Else
                        package = "fail"
                End Select

            Case Busprotocol.profibus

                'ausreichend Zeit lassen bis der Timer des TI125 Busses abläuft
                package = Profibus.MakeInitTelegramm(TL_Mainform.Global_BusAdresse)
                ' Timeoutzeit 1 slot + Zeit 
                Failure_Label.Text = "Try"
                Failure_Label.Visible = True
                'Established Slave
                t_ready = Now.AddMilliseconds(13000)

                ' Repeats the init telegram for up to 13000 ms, reading 6 bytes each time. It
                ' stops as soon as a read returns more than two characters, and the label gains
                ' one dot per try.
                Do
                    Application.DoEvents()
                    Write2Port(package)
                    receivedPackage = Read_String_from_Port(6)
                    Failure_Label.Text = Failure_Label.Text & "."

                Loop Until Now > t_ready Or receivedPackage.Length > 2

                ' A further 1000 ms of the same exchange follows, now with 20-byte reads. As a
                ' Do...Loop Until it sends at least once, even when the first phase already got a
                ' reply.
                wartezeit = 1000
                t_ready = Now.AddMilliseconds(wartezeit)
                Do
                    Application.DoEvents()
                    Write2Port(package)
                    receivedPackage = Read_String_from_Port(20)

                Loop Until Now > t_ready Or receivedPackage.Length > 2
                If receivedPackage.Length > 2 Then
                    Dim pos As Integer
                    Dim address As Integer
                    Dim PackageStr As String
                    ' The character before the last Chr(22) is read as the address plus 1, so a
                    ' character with code 6 gives address 5. If there is no Chr(22), or it is the
                    ' first character, pos falls below 0 and "3" is returned.
                    pos = receivedPackage.LastIndexOf(Chr(22)) - 1
                    If pos < 0 Then
                        package = "3"
                        Exit Select
                    End If
                    address = Asc(receivedPackage(pos)) - 1

                    ' On a matching address, the final diagnosis request is sent. A zero tenth
                    ' character (index 9) in its reply gives ACK, otherwise "2". Any other address
                    ' gives "1", and no reply at all leaves "-1".
                    If address = TL_Mainform.Global_BusAdresse Then
                        package = Profibus.makeAbschlussDiagnoseAnforderung(TL_Mainform.Global_BusAdresse)

                        Write2Port(package)
                        PackageStr = Read_String_from_Port(20)
                        If PackageStr.Length > 9 AndAlso Asc(PackageStr(9)) = 0 Then
                            package = Chr(TL_Mainform.TA_Ack)
                        Else
                            package = "2"
                        End If
                    Else
                        package = "1"

                    End If

                Else

                    package = "-1"
                End If


        End Select
        ClosePort()
        Return (package)

    End Function
End Class
