' A Windows Forms editor keeps up to 255 pages of text, four lines of 40 characters each, for a
' TA125 text display. It stores display effects inside the page text as single control characters
' and turns them into ESC sequences before sending. Pages sit in the Page array and each page's
' eight variables in the Shared TLVariable array. Both are written to and read from an RTF file
' with marker lines, and RTFBox_Anzeige serves as both preview and file buffer. For STX/ETX and
' Modbus, Send_Text2TA125 sends synchronously. For Profibus DP the text is split into RS232_Paket,
' and Timer_Profibus_zyklus_Tick sends one telegram per tick and advances Paketzähler until it
' passes MaxPaketzähler.
Option Explicit On

Imports System.Threading

''' <summary>
''' All Shared members can be read and written without an instance of the form, so state such as the
''' bus settings, the packet buffer and the variable table is global to the program.
''' </summary>
Public Class TL_Mainform
    Inherits System.Windows.Forms.Form
    'Version History: 
    '1.0  2010.07.26 -> Modbus-RTU zugefügt
    '1.0.1 2010.08.02-> SB_Basisdiag neu geschrieben, damit Modbus-TCP verwendet werden kann, TL_Mainform
    '1.1 2010.08.05  ->Block GetMODBusstr auf 4 Zeichen ergänzt, damit Paket 1 nicht falsch erkannt wird
    '->Displayvorschau -> Setzen von DA-Öffner und Schließer fehlt ergänzt.
    '->Löschen aller Seiten im TA125, 
    '->Timeout-Problem für Slave-Profibus bei Modbus-Fehlgeschlagen behoben  (TL_Mainform)
    '1.1.2 2010.09.06  -> Verhindern der Vari-Eingabe fehlt behoben
    '1.1.3 2010.09.18 ->holt die DI-Anzeige von Serial_diag und bringt es ins Textlink , ebenso wir die Zeilenumbrüche mit 0A durch die Funktion DecString2HexString vergeben.
    '->beim Modbus wird die Wartezeit aus die Paketgröße berechnet, die Geschwindigkeit wird nun beim Begin des Sendevorgangs dem Display angepasst , BEi Variableneingabe wird nun eine Schutz eingefügt, das ein Leerzeichen als Variablenwert eingegeben werden muss.
    '1.1.4 2010.09.28   -> Wird die Com-Port-Nummer ausgetauscht, muss auch das LongEventhandling verändert werden -EF 10.1 -> wird dem Variablen- Array, der Canel-button geändert, so das die vorherigen Einstelllungen wieder ins Array geschrieben werden können
    '1.1.5 2010.10.06   ->I_Input_groesse erhöht, alle Eingaben in diese Box und IP-Adr, wird auf 40er Länge reduziert
    '1.2 ->bei Modbus-Begin .Write2Port mit 200 Timeoutzeit immer 200ms warten, dann reagiert Mbliste erst, dann die Kommunikation auf TA125 ok
    '1.3 Profibus-zyklus in Profibus-Class-Modul verlagert
    'Verlagerung der Com-Variablen unter RS232_Paket[]
    '1.3.1 Variableneingabe bei Modbus nicht möglich behoben
    '1.3.2 Laden von Pages mit Vari-Feldern - Modbus-Verbindung ändert sich auf TCP-> RS232_Paket auf 33 groß, wegen Profibus
    '1.3.3 Textboxvari zeigt nun auch die Textlink- Variableninhalte an und accept button ist nun Return taste bei setvariables
    '1.3.4 22.11.2010 -> Wird nun das Textlink Dokument auf das TA125 kopiert , kann man nun auf der TA125 blättern.
    '1.4.0 07.12.2010 ->Die gezeigte DI-Anzeige wechselt bei keinem neuen  Paket, sondern sie wechselt die DI doch erst, 
    'wenn das Antwortpacket ein korrektes Ack enthält, bedeutet bei Profibus handshake bestanden.
    'Bei der Übertragung nun auch Profimodus oder Stx-Etx hier kann durch Fehlerübertragung unter Byeinfügung , gesteuert werden


    Public Structure TL_vari_typ 'Variablen define
        ''' <summary>
        ''' Value text of the variable: shown in the preview, listed in TextBoxVari, written into
        ''' the file and sent in the fill string for VTyp 0.
        ''' </summary>
        Dim Inhalt As String
        ''' <summary>
        ''' Code is only cleared in Init_Variables within this file.
        ''' </summary>
        Dim Code As String
        Dim VTyp As Byte '0=unsichtbar, 1=ASCII, 2=aufsteigend, 3=abfallend, 4=Rundlauf, 5=invers
        ''' <summary>
        ''' VLaenge, Nkomma and VTyp are sent as the three numeric fields of the ESC
        ''' "[n;len;nk;typV" sequence built by Sendetext_generieren.
        ''' </summary>
        Dim VLaenge As Byte  'Anzahl Ziffern
        Dim Nkomma As Byte 'Nachkommastellen

    End Structure
    ''' <summary>
    ''' The first index is the variable number 1..Max_Vari and the second the page number
    ''' 1..maxSeitenAnzahl. Index 0 in both dimensions exists because VB upper bounds are inclusive,
    ''' but the loops here never fill it.
    ''' </summary>
    Public Shared TLVariable(8, 255) As TL_vari_typ  'Array enthält: Aktive variablen und Vari-Code der Page

    ''' <summary>
    ''' The Shared fields hold the parsed port settings. Set_Bus_protokoll_in_statusbar reads
    ''' ioSpeed right after Split_ComPortsettings, and the wait-time formulas in Send_Text2TA125
    ''' divide by ioSpeed. valid is the only per-instance field.
    ''' </summary>
    Public Structure ComPort_Set_typ 'Eigenschaften des Com-Ports
        Public Shared iPort As Short
        Public Shared ioSpeed As Int32
        Public Shared ioData As Short
        Public Shared ioParity As String
        Public Shared ioStop As Short
        Public Shared comBufferSize As Int32 'Größe des Pufferspeichers des Com-Adapters, bis zudem hin werden Daten angenommen
        Dim valid As Boolean
    End Structure
    ''' <summary>
    ''' Loaded from the registry in MainForm_Load (default "1,9600,8,N,1,512"), handed unchanged to
    ''' every OpenPort call and saved again on close.
    ''' </summary>
    Public Shared ComPort_Settings As String 'Einstellungen als String,  "Port_Nummer,Datenrate,Datenlänge,Parity,Stoplänge,Buffergröße"
    ''' <summary>
    ''' Selects the transport in every Select Case here: 0 STX/ETX, 1 Modbus, 2 Profibus DP,
    ''' matching the status bar captions. The default from the registry is 0.
    ''' </summary>
    Public Shared Global_Busprotokoll As Short

    Public Const MaxBusAdresse As Integer = 127
    ''' <summary>
    ''' Used as the Profibus slave address in ProfibusSendText and as the first byte expected in a
    ''' Modbus reply. The default is 61.
    ''' </summary>
    Public Shared Global_BusAdresse As Byte 'Adr. des Slave für Profi- und Modbus

    'Bussystem und Adapter-Einstellungen von TL_Mainform
    Private Const Softwareversion As String = "1.5.2"
    Private Const Releasedatum As String = "19.01.2011"
    ''' <summary>
    ''' Bounds every page loop, the two page combo boxes and the page number in the Profibus and ESC
    ''' commands. The value fits the Byte used for ActualPage.
    ''' </summary>
    Public Const maxSeitenAnzahl As Short = 255S  'Anzahl  Seiten 
    Private Const maxSeitenAnzahlStellen As Short = 3S '1, 10, 100, Seitejunmmerfeld länge gesamt
    Private Const Dateifilter As String = "tlk-Files |*.tlk|txt-files|*.txt|all files|*.*"
    ''' <summary>
    ''' The file layout is a Pagetext marker with its page number on its own line, then the page
    ''' text, repeated for each non-empty page, then this marker followed by the variable section.
    ''' </summary>
    Private Const SuperZeichen_VariStart As String = "%TA125-Variablen:"
    Private Const SuperZeichen_Pagedefinition As String = "%TA125-Pagetext"
    ''' <summary>
    ''' Each block in the variable section starts with a line "Page n". Vari_felder_laden reads the
    ''' number from the column where this prefix's trailing space sits.
    ''' </summary>
    Private Const VariablenVonPage As String = "Page "
    Private Const DefaultFileName As String = "Textlink"

    ''' <summary>
    ''' Visible characters per display line. Bedingt_Textzeilen_kürzen adds the number of control
    ''' characters in the line on top of this limit.
    ''' </summary>
    Private Const maxTextanzeigeZeilenlength As Short = 40S 'Anzahl Zeichen pro Zeile
    ''' <summary>
    ''' TextBoxPage_TextChanged cuts the text back when a fifth line appears.
    ''' </summary>
    Private Const ZeilenProSeite As Short = 4S 'Anzahl Zeilen pro Seite
    Private Const AnzahlTextBoxen As Short = 7S 'Anzahl Zeilen die auf dem Schirm zu sehen sind


    Private Const max_DI_TA125 As Short = 12S
    'Steuersachen
    Public Const ESC As Char = Chr(27)

    ''' <summary>
    ''' The ESC_ constants are the sequences that Sendetext_generieren writes in place of the
    ''' single-character Code_ markers of the edited text.
    ''' </summary>
    Private Const ESC_BlinkenEin As String = ESC & "[5m"
    Private Const ESC_SchnellBlinkenEin As String = ESC & "[6m" 'Schnell auf 2Hz blinken
    Private Const ESC_BlinkenAus As String = ESC & "[25m"
    Private Const ESC_GrossTextEin As String = ESC & "[1m"
    Private Const ESC_GrossTextAus As String = ESC & "[22m"
    Private Const ESC_NormalText As String = ESC & "[0m"
    Private Const ESC_Home As String = ESC & "[H"
    Private Const ESC_Clear As String = ESC & "[2J"
    Private Const ESC_DAoffen As String = ESC & "[0X"
    Private Const ESC_DAgeschlossen As String = ESC & "[1X"
    Private Const ESC_CursorDown As String = ESC & "[1B"
    'STX/ETX Parameter:
    Private Const STX As Char = Chr(02)
    Private Const ETX As Char = Chr(03)
    'Abbruch-Parameter für Übertragung und Anzeige bei Stapelsteuerung
    Public Const Clear_Page As String = ESC_Clear & ESC_Home & ESC_NormalText
    ''' <summary>
    ''' TA_Ack is compared with the character code of a reply. In Check_connection2TA125,
    ''' TA_keineAntwort and TA_Nack are compared as digit strings, so "" &amp; TA_keineAntwort gives
    ''' "1", not Chr(1).
    ''' </summary>
    Public Const TA_keineAntwort As Short = 1S
    Public Const TA_Nack As Short = 2S
    Public Const TA_Ack As Short = 6S
    Public Const CR As String = Chr(13)
    Public Const LF As String = Chr(10)

    ''' <summary>
    ''' The Code_ characters are stored directly in TextBoxPage.Text and in Page().
    ''' Vorschau_erstellen renders them as colour or font changes, and Sendetext_generieren converts
    ''' them to ESC sequences.
    ''' </summary>
    Private Const Code_Grosstext As Char = Chr(17)
    Private Const Code_DO As Char = Chr(21)
    Public Const Code_DC As Char = Chr(22)
    Private Const Code_2Hz As Char = Chr(24)
    Private Const Code_4Hz As Char = Chr(18)
    Private Const Code_Normaltext As Char = Chr(19)
    ''' <summary>
    ''' Appended by Bedingt_Textzeilen_kürzen to a line that reaches its full length.
    ''' Sendetext_generieren drops it together with the two characters after it.
    ''' </summary>
    Public Const Code_RechterRand As Char = Chr(20) 'Rechter Rand der Seite,bzw. Zeilenende  max. 40 Zeichen
    ''' <summary>
    ''' Always followed by one digit, the variable number 1..8, as inserted by
    ''' Insert_Variables2TextboxPage.
    ''' </summary>
    Private Const Code_Variable As Char = Chr(26)

    ''' <summary>
    ''' Fixed chunk length used by Blinder_Packetteiler for Profibus transfers.
    ''' </summary>
    Public Const Profibus_Packetgroesse As Short = 33S 'Bitte vorher berechnen, wieviel Zeichen rausgehen
    ''' <summary>
    ''' Longest packet Send_Text2TA125 sends for STX/ETX. Longer texts go through
    ''' STXETX_Paketteiler.
    ''' </summary>
    Private Const STXETX_Packetgroesse As Short = 255S

    ''' <summary>
    ''' Chunk length for Modbus data packets. Each chunk is wrapped by GetModBusStr before writing.
    ''' </summary>
    Private Const ModBus_Packetgroesse As Short = 33S
    ''' <summary>
    ''' Highest index of RS232_Paket, so at most 200 packets can be stored at indices 1..200.
    ''' </summary>
    Private Const max_Anzahl_d_pakete As Short = 200S
    ''' <summary>
    ''' Worked example for STX/ETX at 9600 baud with a 30-character packet: 200 + (2 + 30) / 9600 *
    ''' 8 * 10 * (10 * 20) = 200 + 53.3, giving a wait of about 253 ms.
    ''' </summary>
    Public Const Serieller_Wartezeitfaktor As Short = 10S ' Dieser wert mal Zeichenfolge des größten Paketes * 200 bedeutet Wartezeit
    Public Const default_SIOBuffer As Short = 512S
    Public Const default_SIOTimeout As Integer = 2000I
    Private Const LineStr As String = "----------------------------------------"
    Private Const DP_Fehlermeldungen1 As String = "No Connection to TA125 PB-DP"
    Private Const DP_Fehlermeldungen2 As String = "Hardware - connection to TA125 PB-DP is ok" & LF & _
                                                 "Diagnostics : Slave is not ready for data exchange" & LF & _
                                                 "Use Init-Profibus- function in serial i/O- menu"

    ''' <summary>
    ''' Paketzähler is the next packet to send and MaxPaketzähler the index of the last packet
    ''' filled. Callers set both to 1 before splitting, and a transfer counts as finished once
    ''' Paketzähler passes MaxPaketzähler.
    ''' </summary>
    Public Shared Paketzähler As Integer 'Zähler mit den Paketen über den RS232
    Public Shared MaxPaketzähler As Integer  'Anzahl Pakete vom Textlink zum TA125
    ''' <summary>
    ''' The splitters write from index MaxPaketzähler upward, so callers must reset MaxPaketzähler
    ''' to 1 first or old packets stay in front.
    ''' </summary>
    Public Shared RS232_Paket(max_Anzahl_d_pakete) As String
    ''' <summary>
    ''' Set to False on load. When True, Modbus transfers confirm every packet by checking that the
    ''' slave's comm event counter rose by one.
    ''' </summary>
    Public Shared Zusaetzicher_Modbus_CommEvent_Check As Boolean


    'Variablen Definitionen
    Public Const String_Min_Var_Len = Chr(1) & Chr(1) & Chr(2) & Chr(2) & Chr(2) & Chr(1) & Chr(1) & Chr(1) & Chr(3) & Chr(8) & Chr(1)
    Public Const String_Max_Var_Len = Chr(4) & Chr(1) & Chr(4) & Chr(6) & Chr(11) & Chr(3) & Chr(5) & Chr(10) & Chr(12) & Chr(8) & Chr(8)
    Public Const String_Max_Var_Len_Profi = Chr(4) & Chr(1) & Chr(4) & Chr(6) & Chr(11) & Chr(3) & Chr(5) & Chr(10) & Chr(12) & Chr(8) & Chr(8)
    ''' <summary>
    ''' Number of variables per page, also the digit range after Code_Variable. Refresh_TextBoxVari
    ''' and Insert_Variables2TextboxPage assume it is even.
    ''' </summary>
    Private Const Max_Vari As Short = 8S 'Maximale Anzahl Variablen
    Private Const maxvariablenlaenge As Short = 10S
    ''' <summary>
    ''' Number given to the next variable inserted into the page text. It cycles 1..Max_Vari.
    ''' </summary>
    Public Shared ActualVari As Integer 'Für on Timer_Profibus_zyklus_ClassEvent
    ''' <summary>
    ''' Page whose variables Sendetext_generieren and Variablen_fuellen_generieren read. Upload
    ''' loops set it per page and restore it afterwards.
    ''' </summary>
    Public Shared ActualPage As Byte
    ''' <summary>
    ''' Cleared at the start of upload and erase loops, which stop at the next page once it is True.
    ''' </summary>
    Public Shared StopBefehl As Boolean 'Wird zum unterbrechen  der Page uploads etc benutzt.

    'Member variables
    Private Page(maxSeitenAnzahl) As String 'Pageinhalt
    ''' <summary>
    ''' Set on every text change and cleared after open or save. Closing and New ask to save while
    ''' it is True.
    ''' </summary>
    Private Textlink_Modified As Boolean
    Private V1mod As Boolean

    ''' <summary>
    ''' Order matters: ComPort_Settings must be read before Set_Bus_protokoll_in_statusbar, which
    ''' parses it for the baud rate shown.
    ''' </summary>
    Private Sub MainForm_Load(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Load
        Dim I As Integer
        'Load Settings
        Left = CInt(GetSetting(Name, "Settings", "MainLeft", CStr(100)))
        Top = CInt(GetSetting(Name, "Settings", "MainTop", CStr(100)))

        'Instanzen und Felder erstellen, die keine datenbindung benötigen
        ComPort_Settings = GetSetting(Name, "Settings", "ComPort_Settings", "1,9600,8,N,1,512")
        Global_Busprotokoll = CShort(GetSetting(Name, "Settings", "Global_Busprotokoll", CStr(0)))
        Global_BusAdresse = CByte(GetSetting(Name, "Settings", "Global_BusAdresse", CStr(61)))
        Text = DefaultFileName
        'Paketeinstellungen für ausgewähltes Protokoll einstellen
        Set_Bus_protokoll_in_statusbar()
        CB_PageRecall.Items.Clear()

        ' Both combo boxes list the pages 1..255 as strings. Their Text is later turned into
        ' numbers with CByte or CShort.
        For I = 1 To maxSeitenAnzahl
            CB_Pageselect.Items.Add(CStr(I))
            CB_PageRecall.Items.Add(CStr(I))
        Next
        CB_Pageselect.Text = "1"
        ' Column ruler above the 40-character edit lines.
        Label1.Text = "1        10        20       30        40"
        ' Init_Variables sets ActualPage to 1, and the next line reads it again from the combo
        ' box, which now also says 1.
        Init_Variables()
        '-------------------
        Me.Textlink_Modified = False
        ActualPage = CByte(CB_Pageselect.Text)
        '-----------------------
        Zusaetzicher_Modbus_CommEvent_Check = False

    End Sub
    ''' <summary>
    ''' Clears content, code and type of all eight variables on every page and restarts variable
    ''' numbering at V1. VLaenge and Nkomma are left as they are, and VTyp 0 afterwards means every
    ''' variable counts as the invisible kind in Variablen_fuellen_generieren.
    ''' </summary>
    Private Sub Init_Variables()
        Dim i As Integer
        Dim j As Integer
        ActualVari = 1
        ActualPage = 1
        For j = 1 To Max_Vari

            For i = 1 To maxSeitenAnzahl
                TLVariable(j, i).Inhalt = ""
                TLVariable(j, i).Code = ""
                TLVariable(j, i).VTyp = 0
            Next
        Next

    End Sub

    ''' <summary>
    ''' Parses ComPort_Settings first so ComPort_Set_typ.ioSpeed is current, then shows protocol and
    ''' baud rate in panel 3. A protocol value other than 0, 1 or 2 leaves the panel text unchanged.
    ''' </summary>
    Public Sub Set_Bus_protokoll_in_statusbar()
        Call Split_ComPortsettings(ComPort_Settings)
        Select Case Global_Busprotokoll
            Case 0
                StatusBar_main.Panels(3).Text = "STX/ETX : " & ComPort_Set_typ.ioSpeed
            Case 1
                StatusBar_main.Panels(3).Text = "Modbus : " & ComPort_Set_typ.ioSpeed
            Case 2
                StatusBar_main.Panels(3).Text = "Profibus DP : " & ComPort_Set_typ.ioSpeed
        End Select
    End Sub
    Private Sub MainForm_Closed( _
        ByVal eventSender As System.Object, _
        ByVal eventArgs As System.EventArgs) _
        Handles MyBase.Closed

        'Save Settings
        If WindowState <> FormWindowState.Minimized Then
            SaveSetting(Name, "Settings", "MainLeft", CStr(Left))
            SaveSetting(Name, "Settings", "MainTop", CStr(Top))
            SaveSetting(Name, "Settings", "MainWidth", CStr(Width))
            SaveSetting(Name, "Settings", "MainHeight", CStr(Height))
        End If
        ' Port settings, protocol and address are written on every close, including values changed
        ' through the settings dialog.
        SaveSetting(Name, "Settings", "ComPort_Settings", ComPort_Settings)
        SaveSetting(Name, "Settings", "Global_Busprotokoll", CStr(Global_Busprotokoll))
        SaveSetting(Name, "Settings", "Global_BusAdresse", CStr(Global_BusAdresse))

    End Sub

    ''' <summary>
    ''' Yes runs File_save, and a cancelled save dialog still lets the form close. Cancel keeps the
    ''' form open through e.Cancel, and No closes without saving.
    ''' </summary>
    Private Sub MainForm_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles MyBase.Closing
        If Textlink_Modified Then
            Select Case MsgBox("Save Changes?", MsgBoxStyle.YesNoCancel Or MsgBoxStyle.Question)
                Case MsgBoxResult.Yes
                    File_save(Me.TextBoxPage, Nothing)
                Case MsgBoxResult.Cancel
                    e.Cancel = True
            End Select
        End If
    End Sub

    Private Sub Menu_New_click( _
            ByVal eventSender As System.Object, _
            ByVal eventArgs As System.EventArgs) _
            Handles MenuItem_new.Click

        Toolbar_New()
    End Sub

    Private Sub Menu_Open_click( _
        ByVal eventSender As System.Object, _
        ByVal eventArgs As System.EventArgs) _
        Handles MenuItem_open.Click

        Call File_Open(Me.TextBoxPage, Nothing)

    End Sub

    Private Sub Menu_Save_click( _
    ByVal eventSender As System.Object, _
    ByVal eventArgs As System.EventArgs) _
    Handles MenuItem_save.Click

        ' The title still equals DefaultFileName when no file was opened or saved, so the user is
        ' asked for a name. Otherwise the title holds the file path set by File_Open or File_save
        ' and is overwritten directly.
        Select Case Me.Text
            Case DefaultFileName
                File_save(Me.TextBoxPage, Nothing)
            Case Else
                ' The RTF box must first be refilled with the pages and variables, because it
                ' normally holds only the preview.
                Call PageArray_u_VariArray2rtfBox()                         '--> Seite in RTFBox
                Me.RTFBox_Anzeige.SaveFile(Me.Text, RichTextBoxStreamType.RichText)
                Textlink_Modified = False
                ' Saving replaced the RTF box content with the file text, so the preview is
                ' rebuilt afterwards.
                Call Vorschau_erstellen()
        End Select


    End Sub

    Private Sub Menu_Saveas_click( _
    ByVal eventSender As System.Object, _
    ByVal eventArgs As System.EventArgs) _
    Handles MenuItem_saveas.Click

        Call File_save(Me.TextBoxPage, Nothing)

    End Sub

    Private Sub Menu_exit_click( _
    ByVal eventSender As System.Object, _
    ByVal eventArgs As System.EventArgs) _
    Handles MenuItem_exit.Click
        Me.Close()
    End Sub

    Private Sub Menu_copy_click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenuItem_Copy.Click
        System.Windows.Forms.Clipboard.SetDataObject(Me.TextBoxPage.SelectedText)
    End Sub


    Private Sub MenuItem_Cut_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenuItem_Cut.Click
        ' Cut copies the selection to the clipboard and then deletes it from the page. The
        ' deletion raises TextChanged and marks the document modified.
        System.Windows.Forms.Clipboard.SetDataObject(Me.TextBoxPage.SelectedText)
        Me.TextBoxPage.SelectedText = ""

    End Sub

    Private Sub MenuItem_Paste_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenuItem_Paste.Click
        Dim iData As System.Windows.Forms.IDataObject = System.Windows.Forms.Clipboard.GetDataObject()

        ' Only text data is pasted. Other clipboard formats are ignored.
        If (iData.GetDataPresent(System.Windows.Forms.DataFormats.Text)) Then
            Me.TextBoxPage.SelectedText = iData.GetData(System.Windows.Forms.DataFormats.Text).ToString()
        End If


    End Sub


    Private Sub MenuItem_CodeCopy_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenuItem_CodeCopy.Click
        ' The clipboard receives the translated send string, with ESC sequences in place of the
        ' Code_ characters and Clear_Page in front, not the raw edit text.
        System.Windows.Forms.Clipboard.SetDataObject(Sendetext_generieren(Clear_Page & Me.TextBoxPage.Text))

    End Sub

    Private Sub MenuItem_InsertVari_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenuItem_InsertVari.Click
        Insert_Variables2TextboxPage()
    End Sub

    Private Sub MenuItem_EditVari_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenuItem_EditVari.Click
        ' The handler ignores its arguments, so an empty string and Nothing are enough here.
        TextBoxVari_DoubleClick("", Nothing)
    End Sub

    Private Sub MenuItem_CheckConnection_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenuItem_CheckConnection.Click
        Call Check_connection2TA125()
    End Sub

    Private Sub MenuItem_Upload_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenuItem_Upload.Click
        Call UploadPages2TA125()
    End Sub

    Private Sub MenuItem_Erase_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenuItem_Erase.Click
        Call Clear_all_Pages_in_TA125()
    End Sub

    Private Sub Menu_options_click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MenuItem_Settings.Click
        Dim dlgOpt As SBasisDiag

        dlgOpt = New SBasisDiag
        ' Unchecking CB_online stops the Profibus timer through CB_online_CheckedChanged, so no
        ' transfer runs while protocol or port change in the dialog.
        Me.CB_online.Checked = False
        dlgOpt.ShowDialog()
        dlgOpt.Dispose()

        ' The dialog may have changed protocol or baud rate, so the status bar is rebuilt
        ' afterwards.
        Call Set_Bus_protokoll_in_statusbar()
    End Sub

    Private Sub MenuItem_About_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenuItem_About.Click

        Dim msg As String
        msg = "Textlink Version "
        msg &= Softwareversion & ", " & Releasedatum
        msg &= vbCrLf
        msg &= vbCrLf & "Programmier- Tool zur Erstellung, Archivierung "
        msg &= vbCrLf & "und zur Übertragung von Texten an die Textanzeige TA125"
        msg &= vbCrLf & "-"
        msg &= vbCrLf & "Max Mustermann"
        msg &= vbCrLf & "Musterfirma AG"
        msg &= vbCrLf & "Musterstr. 1"
        msg &= vbCrLf & "12345  Musterstadt"
        msg &= vbCrLf & "Tel: 00000 00000 -0,  Fax: -00"
        msg &= vbCrLf & "http://www.vendor.example"


        MsgBox(msg, MsgBoxStyle.Information)
    End Sub

    ''' <summary>
    ''' Runs on every edit, including the text assignments made by Bedingt_Textzeilen_kürzen,
    ''' SetTA125DigOutput and the toolbar handlers. Each run stores the page and rebuilds the
    ''' preview.
    ''' </summary>
    Private Sub TextBoxPage_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TextBoxPage.TextChanged
        'Maximale Zeilen einhalten -  Zeichenlänge wird bereits durch die Maxcharactor sichergestellt
        If (Me.TextBoxPage.Lines.Length) > ZeilenProSeite Then
            ' When a fifth line exists, the last character of the whole text is deleted. This
            ' assignment raises TextChanged again before the rest of this run continues.
            Me.TextBoxPage.Select(Me.TextBoxPage.TextLength - 1, 1)
            Me.TextBoxPage.SelectedText = ""
        End If
        'Wenn Textzeilen länger als 40 -> Ab ins Array, das Array wirf die zuviel vorhandenen Zeichen am Ende einfach weg.
        Call Bedingt_Textzeilen_kürzen()
        ' Must follow the shortening so the page array gets the trimmed text.
        Call TextBox2PageArray()
        'Text in RTFbox darstellen
        Call Vorschau_erstellen()

        ' "0" is not one of the list items 1..255, so after an edit the recall box no longer names
        ' a stored page.
        CB_PageRecall.Text = "0"
        ActualPage = CByte(Me.CB_Pageselect.Text)
        Textlink_Modified = True


    End Sub


    ''' <summary>
    ''' Enforces the 40-character lines in place. It rebuilds TextBoxPage.Text from its lines, adds
    ''' or removes the Code_RechterRand marker, and puts the caret back at its old position.
    ''' </summary>
    Private Sub Bedingt_Textzeilen_kürzen()
        ' Setting TextBoxPage.Text below raises TextChanged, which calls this method again. The
        ' Static flag makes that nested call return at once.
        Static SchleifeFehler As Boolean  'Schleifensperre, weil durch Textkopieren das Ereignis mehrfach ausgelöst wird

        If Not SchleifeFehler Then
            SchleifeFehler = True
            Dim PosBeiStart As Integer
            Dim i As Integer  'Zeilenzähler Text
            Dim sonderzeichen_in_zeile As Integer
            ' The caret index counts from the text before the rebuild. Line breaks are normalized
            ' to CRLF because the text is rejoined with vbCrLf, so the caret is restored at the
            ' same character even when Enter gave a single LF.
            PosBeiStart = Len(Replace(Replace(Mid(Me.TextBoxPage.Text, 1, Me.TextBoxPage.SelectionStart), vbCrLf, vbLf), vbLf, vbCrLf)) 'Stelle im Text mit CR LF (Enter gibt unter Mono nur LF)
            Dim strTextZeilen() As String = Me.TextBoxPage.Lines

            For i = 0 To strTextZeilen.GetUpperBound(0)
                ' The allowed length of a line is 40 plus the number of control characters
                ' Count_Sonderzeichen finds in it, because those characters take no place on the
                ' display.
                sonderzeichen_in_zeile = Count_Sonderzeichen(strTextZeilen(i)) 'Anzahl der Sonderzeichen in Zeile holen
                Select Case strTextZeilen(i).Length
                    ' Example: a line with one blink code and 40 visible characters has length 41
                    ' = 40 + 1 and gets Code_RechterRand appended, unless its last character
                    ' already is one.
                    Case maxTextanzeigeZeilenlength + sonderzeichen_in_zeile
                        If strTextZeilen(i)(strTextZeilen(i).Length - 1) <> Code_RechterRand Then
                            strTextZeilen(i) &= Code_RechterRand
                        Else
                            'Rechter Rand schon vorhanden -  Nicht zufügen
                        End If
                    ' Too long: cut to the first 40 characters, which drops the overflow typed
                    ' past the margin.
                    Case Is > maxTextanzeigeZeilenlength + sonderzeichen_in_zeile

                        strTextZeilen(i) = Mid(strTextZeilen(i), 1, maxTextanzeigeZeilenlength)
                        ' The marker is added only to the first three lines (index 0..2). The
                        ' fourth line of a page is cut without one.
                        If i < 3 Then
                            ' On the last existing line, CR and LF follow the marker, so typing
                            ' past the margin moves on to a new line.
                            If i = strTextZeilen.GetUpperBound(0) Then
                                strTextZeilen(i) = strTextZeilen(i) & Code_RechterRand & CR & LF
                            Else
                                strTextZeilen(i) = strTextZeilen(i) & Code_RechterRand

                            End If

                        End If
                    ' Shorter than the limit: a marker earlier in the line means the line was
                    ' edited after it was completed.
                    Case Else
                        Dim IndexChar20 As Integer
                        IndexChar20 = strTextZeilen(i).LastIndexOf(Code_RechterRand)
                        'Die Funktion Bedingt_Textzeilen_kürzen wird ausgelöst wenn Zeile in Textbox wächst, er setzt Selktionstart nach dem Durchrechnen der anpassungswerte
                        'wieder zurück.

                        Select Case IndexChar20
                            ' No marker in the line, so it stays as it is.
                            Case -1
                                'Nix gefunden
                            Case maxTextanzeigeZeilenlength + sonderzeichen_in_zeile
                                'Alles i.O. Rechter Rand bei 40 Buchstaben
                                strTextZeilen(i) = Mid(strTextZeilen(i), 1, maxTextanzeigeZeilenlength + sonderzeichen_in_zeile)
                            ' Drops the last character of the line. Example: "ABC" &
                            ' Code_RechterRand has length 4, the marker sits at index 3, which is
                            ' below 40, so the line becomes "ABC".
                            Case Is < maxTextanzeigeZeilenlength + sonderzeichen_in_zeile   'Chr(20) vorhanden aber nicht an der letzten position
                                'Diese Zeile Kürzen, bis Chr(20) vorhanden ist, beim Cursorkarossell 
                                strTextZeilen(i) = Mid(strTextZeilen(i), 1, strTextZeilen(i).Length - 1)
                        End Select
                End Select
            Next i
            ' This assignment re-raises TextChanged while the guard is still set, so the nested
            ' call skips the shortening but stores the page and rebuilds the preview.
            Me.TextBoxPage.Text = String.Join(vbCrLf, strTextZeilen)
            ' The guard is released before the caret is restored. Select does not change the text,
            ' so it does not lead back into this method.
            SchleifeFehler = False
            Me.TextBoxPage.Select(PosBeiStart, 0)
        End If
    End Sub
    ''' <summary>
    ''' Rebuilds the RTF preview character by character from TextBoxPage.Text. Blink codes colour
    ''' the following text, Code_Grosstext switches the font, and variable markers are replaced by
    ''' the variable's content for the page in CB_Pageselect.
    ''' </summary>
    Private Sub Vorschau_erstellen()
        Dim Index As Integer
        Dim EinStr As String = Me.TextBoxPage.Text
        Dim VariNr As Integer


        ' RTFBox_Anzeige also serves as the file buffer in load and save, so those paths call this
        ' method again afterwards to restore the preview.
        Me.RTFBox_Anzeige.Clear()
        Me.RTFBox_Anzeige.Font = Me.TextBoxPage.Font
        For Index = 1 To EinStr.Length
            Select Case Mid(EinStr, Index, 1)
                ' Colour stays in effect for all text appended until Code_Normaltext resets it to
                ' the edit box colour: blue for 2 Hz and red for 4 Hz.
                Case Code_2Hz
                    'Blink-Begin
                    Me.RTFBox_Anzeige.SelectionColor = System.Drawing.Color.Blue
                Case Code_4Hz
                    'Schnell-Blink-Ein
                    Me.RTFBox_Anzeige.SelectionColor = System.Drawing.Color.Red
                Case Code_Normaltext
                    'Blink-Aus
                    Me.RTFBox_Anzeige.SelectionColor = Me.TextBoxPage.ForeColor

                ' Switches the font for the rest of the preview. Nothing in this loop switches it
                ' back.
                Case Code_Grosstext
                    'Groß-Text-Ein
                    Me.RTFBox_Anzeige.Font = Me.RichTextBox1.Font

                ' The single digit after the code selects the variable. If it is not a digit,
                ' VariNr keeps its previous value, initially 0, whose content is empty, so nothing
                ' is shown.
                Case Code_Variable ' Variable in Text bringen
                    If Index < EinStr.Length Then
                        If IsNumeric(Mid(EinStr, Index + 1, 1)) Then
                            VariNr = CInt(Mid(EinStr, Index + 1, 1))
                        End If
                        ' Only variables with content appear in the preview. An empty variable
                        ' leaves no gap.
                        If IsNumeric(VariNr) And TLVariable(VariNr, CInt(CB_Pageselect.Text)).Inhalt <> "" Then
                            Me.RTFBox_Anzeige.AppendText(TLVariable(VariNr, CInt(CB_Pageselect.Text)).Inhalt)
                        End If
                        ' Skips the variable digit so it is not appended as text as well.
                        inc(Index)
                    End If
                ' CR is skipped but LF falls through to Case Else, so lines still break once each
                ' in the preview.
                Case CR
                ' The digital output codes affect only the device and have no visible form in the
                ' preview.
                Case Code_DC
                Case Code_DO

                Case Else

                    Me.RTFBox_Anzeige.AppendText(Mid(EinStr, Index, 1))
            End Select
        Next
    End Sub

    ''' <summary>
    ''' Stores the text box into the page that was selected at the previous call. LetzteSeite is
    ''' incremented first and then set to the current selection minus 1. Example: after a call with
    ''' page 3 selected it is 2. After the user picks page 5, the next call stores into Page(3) and
    ''' leaves LetzteSeite at 4.
    ''' </summary>
    Private Sub TextBox2PageArray()
        Static LetzteSeite As Short

        ' On the very first call LetzteSeite starts at 0, so the text goes into Page(1).
        LetzteSeite += 1S
        Page(LetzteSeite) = TextBoxPage.Text
        If CB_Pageselect.Text <> "" Then
            LetzteSeite = CShort(Me.CB_Pageselect.Text) - 1S
        End If
    End Sub
    ''' <summary>
    ''' Loads the page named in CB_Pageselect. The assignment raises TextChanged, which stores the
    ''' same text back into that page.
    ''' </summary>
    Private Sub PageArray2TextBox()
        If CB_Pageselect.Text <> "" Then
            TextBoxPage.Text = Page(1 + (CShort(Me.CB_Pageselect.Text) - 1S))
        End If
    End Sub
    ''' <summary>
    ''' The old page must be stored before the new one is loaded, otherwise the edits of the old
    ''' page would be lost.
    ''' </summary>
    Private Sub Update_textboxes()
        Call TextBox2PageArray()
        Call PageArray2TextBox()
    End Sub

    ''' <summary>
    ''' Opens the variable dialog modally, then redraws the variable list and the preview with
    ''' whatever the dialog left in TLVariable.
    ''' </summary>
    Private Sub TextBoxVari_DoubleClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles TextBoxVari.DoubleClick
        Dim dlgOpt As VariForm
        dlgOpt = New VariForm

        dlgOpt.ShowDialog()
        dlgOpt.Dispose()
        Call Refresh_TextBoxVari(ActualPage)
        Call Vorschau_erstellen()
        ' SendeTimer_Tick only switches the timer off again.
        SendeTimer.Enabled = CB_online.Checked
    End Sub


    Private Sub Combox_pageselect_SelectedIndexChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles CB_Pageselect.SelectedIndexChanged
        'Wenn Enter gedrückt wurde oder aus der Listbox die Page ausgewählt wurde, kann CB_Pageselect_keydown aufgerufen werden um die aufrichtigkeit zu testen.
        Combox_pageselect_KeyDown(CB_Pageselect, New System.Windows.Forms.KeyEventArgs(Keys.Enter))
        Call Update_textboxes()
        ActualPage = CByte(CB_Pageselect.Text)
    End Sub

    Private Sub Combox_pageselect_KeyPress(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.KeyPressEventArgs) Handles CB_Pageselect.KeyPress
        ' Only backspace (8) and the digits 48..57 get through. Every other key is marked handled
        ' and never reaches the combo text.
        Dim KeyAscii As Short = CShort(Asc(eventArgs.KeyChar))

        Select Case KeyAscii
            Case 8
            Case 48 To 57

            Case Else
                KeyAscii = 0
        End Select
        If KeyAscii = 0 Then eventArgs.Handled = True


    End Sub
    Private Sub Combox_pageselect_KeyDown(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.KeyEventArgs) Handles CB_Pageselect.KeyDown
        ' Last accepted page number. It starts at 0, so an invalid first entry is replaced by "0"
        ' and then clamped to 1.
        Static BackupPageSelect As Integer
        Dim KeyCode As Short = CShort(eventArgs.KeyCode)

        Select Case KeyCode

            Case Keys.Enter 'Enter gedrückt
                If Not IsNumeric(Me.CB_Pageselect.Text) Then
                    CB_Pageselect.Text = CStr(BackupPageSelect)
                End If
                ' Only the first three characters count, so "1234" becomes 123. The clamp then
                ' makes "300" into 255 and "0" into 1.
                BackupPageSelect = CShort(Mid(Me.CB_Pageselect.Text, 1S, 3S))
                Select Case BackupPageSelect
                    Case Is < 1S
                        BackupPageSelect = 1S
                    Case Is > maxSeitenAnzahl
                        BackupPageSelect = maxSeitenAnzahl
                End Select
                Me.CB_Pageselect.Text = CStr(BackupPageSelect)
                Me.CB_Pageselect.SelectionLength = 0
        End Select

    End Sub

    Private Sub CB_PageRecall_KeyDown(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.KeyEventArgs) Handles CB_PageRecall.KeyDown

        ' Same validation as for CB_Pageselect, with its own remembered value.
        Static BackupPageSelect As Integer
        Dim KeyCode As Short = CShort(eventArgs.KeyCode)

        Select Case KeyCode

            Case Keys.Enter 'Enter gedrückt
                If Not IsNumeric(Me.CB_PageRecall.Text) Then
                    CB_PageRecall.Text = CStr(BackupPageSelect)
                End If
                BackupPageSelect = CShort(Mid(Me.CB_PageRecall.Text, 1S, 3S))
                Select Case BackupPageSelect
                    Case Is < 1S
                        BackupPageSelect = 1S
                    Case Is > maxSeitenAnzahl
                        BackupPageSelect = maxSeitenAnzahl
                End Select
                Me.CB_PageRecall.Text = CStr(BackupPageSelect)
                Me.CB_PageRecall.SelectionLength = 0
        End Select
    End Sub
    ''' <summary>
    ''' Shows a page already stored in the TA125 and fills its variables from TLVariable of that
    ''' page. The combo stays disabled while sending, because the DoEvents loops inside the send
    ''' routines would otherwise let it fire again.
    ''' </summary>
    Private Sub CB_PageRecall_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CB_PageRecall.SelectedIndexChanged

        ActualPage = CByte(Me.CB_PageRecall.Text)
        Call Refresh_TextBoxVari(ActualPage)
        CB_PageRecall.Enabled = False
        Select Case Global_Busprotokoll
            Case 0
                ' STX/ETX recall is two transfers: the ESC "[nT" page command, then the fill
                ' string for the invisible variables.
                Send_Text2TA125(ESC & "[" & Me.CB_PageRecall.Text & "T")
                Send_Text2TA125(Variablen_fuellen_generieren)
                If Me.TabControl1.SelectedTab.Name = "TabPage2" Then SendeTimer.Enabled = CB_online.Checked

            Case 1
                ' Modbus uses a prebuilt frame from Create_PMR with the page number and a flag
                ' taken from LB_DO.TopIndex. Send_Text2TA125 sends such a frame unchanged.
                Send_Text2TA125(Create_PMR("x", ActualPage, (Me.LB_DO.TopIndex <> 0)))

            Case 2
                'Profibus
                CB_show_Click(Nothing, Nothing)
        End Select
        CB_PageRecall.Enabled = True
    End Sub

    ''' <summary>
    ''' True enables and False disables the editing controls. The caller passes False before a
    ''' transfer and True after it.
    ''' </summary>
    Public Sub Eingabe_elemente_Sperren(ByVal freigeben As Boolean)
        Me.TextBoxPage.Enabled = freigeben
        Me.CB_Pageselect.Enabled = freigeben
        Me.CB_PageRecall.Enabled = freigeben
        Me.CB_show.Enabled = freigeben
        Me.CB_Clear.Enabled = freigeben
    End Sub
    Private Sub CB_online_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CB_online.CheckedChanged
        ' The Profibus cycle runs only while CB_online is checked and protocol 2 is selected, so
        ' checking CB_online starts a Profibus transfer and unchecking it stops one.
        Timer_Profibus_zyklus.Enabled = CB_online.Checked And Global_Busprotokoll = 2
        If Timer_Profibus_zyklus.Enabled = False Then
            Me.StatusBar_main.Panels(1).Text = "Serial idle"
            Me.StatusBar_main.Panels(2).Text = "Offline"
        End If

    End Sub


    ''' <summary>
    ''' For STX/ETX and Modbus the page is cleared by one synchronous call, and CB_online is only
    ''' toggled around it. For Profibus, CB_online stays checked and the timer sends the single
    ''' packet and unchecks CB_online when done.
    ''' </summary>
    Private Sub CB_Clear_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CB_Clear.Click

        Eingabe_elemente_Sperren(False)

        Select Case Global_Busprotokoll
            Case 0
                Me.CB_online.Checked = True
                Send_Text2TA125(Clear_Page)
                CB_online.Checked = False

            Case 1
                Me.CB_online.Checked = True
                Send_Text2TA125(Clear_Page)
                CB_online.Checked = False

            Case 2
                Me.CB_online.Checked = True
                ' The recall box text becomes the page number in the Profibus handshake, so "0" is
                ' sent with the clear command.
                Me.CB_PageRecall.Text() = "0"
                Paketzähler = 1
                MaxPaketzähler = 1
                ' The trailing space keeps at least one visible character after the ESC sequences
                ' in the packet.
                Blinder_Packetteiler(Sendetext_generieren(ESC_Clear & ESC_Home & ESC_NormalText & " "), Profibus_Packetgroesse)
        End Select

        Eingabe_elemente_Sperren(True)

    End Sub


    ''' <summary>
    ''' On TabPage2 the page stored in the device, as named in CB_PageRecall, is shown with its
    ''' variables. On the other tab the page being edited is sent directly, after a clear, as a
    ''' temporary display.
    ''' </summary>
    Private Sub CB_show_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CB_show.Click

        Eingabe_elemente_Sperren(False)
        Select Case Global_Busprotokoll
            Case 0
                CB_online.Checked = True
                If Me.TabControl1.SelectedTab.Name = "TabPage2" Then
                    Send_Text2TA125(ESC & "[" & Me.CB_PageRecall.Text & "T")
                    Send_Text2TA125(Variablen_fuellen_generieren)
                Else
                    Send_Text2TA125(Clear_Page)
                    Send_Text2TA125(Sendetext_generieren(Me.TextBoxPage.Text))
                    ' The send routine leaves "Ok" in panel 0 only when the last packet was
                    ' acknowledged, and only that case becomes "100% OK".
                    If Me.StatusBar_main.Panels(0).Text = "Ok" Then Me.StatusBar_main.Panels(0).Text = "100% OK"
                End If
                CB_online.Checked = False
            Case 1
                CB_online.Checked = True
                If Me.TabControl1.SelectedTab.Name = "TabPage2" Then
                    Send_Text2TA125(Create_PMR("x", ActualPage, (Me.LB_DO.TopIndex <> 0)))
                Else
                    ' Modbus sends clear and page text in one call, so it is split into
                    ' 33-character packets together.
                    Send_Text2TA125(Clear_Page & Sendetext_generieren((Me.TextBoxPage.Text)))
                    Send_Text2TA125(Variablen_fuellen_generieren)
                End If
                CB_online.Checked = False
            Case 2

                'Profibus
                CB_online.Checked = True

                If Me.TabControl1.SelectedTab.Name = "TabPage2" Then

                    ' Both counters at 0 let the timer send one handshake that carries only the
                    ' recall page number. The Tick ends this cycle on TabPage2 once Paketzähler
                    ' reaches 2.
                    MaxPaketzähler = 0
                    Paketzähler = MaxPaketzähler
                Else
                    CB_PageRecall.Text = "0"
                    Paketzähler = 1
                    MaxPaketzähler = 1

                    Blinder_Packetteiler(Sendetext_generieren(ESC_Clear & ESC_Home & ESC_NormalText & Me.TextBoxPage.Text), Profibus_Packetgroesse)

                End If


        End Select
        ' For Profibus the controls are unlocked again right away while the timer is still sending
        ' the packets.
        Eingabe_elemente_Sperren(True)


    End Sub


    Private Sub SendeTimer_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles SendeTimer.Tick
        ' One-shot: every tick switches the timer off again.
        SendeTimer.Enabled = False
    End Sub

    ''' <summary>
    ''' One Profibus DP cycle per tick: it opens the port, sends the current handshake telegram,
    ''' reads the reply, updates the DI display and advances Paketzähler when the reply acknowledges
    ''' the telegram. The upload and erase loops wait on the counters and the timer state this
    ''' handler leaves.
    ''' </summary>
    Private Sub Timer_Profibus_zyklus_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles Timer_Profibus_zyklus.Tick
        Dim SerialDiag As SBasisDiag
        Select Case Global_Busprotokoll
            Case 0
            Case 1
            Case 2
                Dim RetMsg As String                        '--> Rückgabe wert
                Dim TH_P As String
                SerialDiag = New SBasisDiag
                ' TH survives between ticks, so the telegram built from a packet on one tick is
                ' the one sent on the next. The first telegram carries "." for page 0.
                Static TH As String = Profibus.Make_New_TA125_Handshake(".", 0, False)   '-->TA125 Handshake
                Static Retrycounter As Integer

                ' The timer is off during the serial exchange so no second tick starts before this
                ' one ends. The last line turns it back on only while CB_online is checked.
                Timer_Profibus_zyklus.Enabled = False           '-->Wird nun über Timer_Profibus_zyklus.enabled verarbeitet

                ' If the port cannot be opened, the method returns with the timer still disabled.
                ' That ends the cycle and lets waiting upload or erase loops finish.
                If SerialDiag.OpenPort(ComPort_Settings) = -1 Then Exit Sub
                TH_P = Profibus.ProfibusSendText(Global_BusAdresse, TH)
                SerialDiag.Write2Port(TH_P)

                ' The reply is read once with argument 20, and the port is closed again on every
                ' tick.
                RetMsg = SerialDiag.Read_String_from_Port(20S) 'Text vom Port holen, 
                SerialDiag.ClosePort()

                If RetMsg.Length > 2 Then Akt_DI_Felder(DecString2HexString(RetMsg))

                ' The reply is accepted when its acknowledge handshake matches the one in the sent
                ' telegram. Trace with MaxPaketzähler = 1: tick 1 sends ".", gets its ack, builds
                ' TH from RS232_Paket(1) and Paketzähler becomes 2. Tick 2 sends that packet, gets
                ' its ack, builds nothing new and Paketzähler becomes 3, which is greater than 2,
                ' so the transfer ends.
                If Profibus.Get_Trans_hs_new(TH_P) = Profibus.Get_Trans_hs_Ack(RetMsg) Then
                    ' A new telegram is built only while packets remain. The extra acknowledged
                    ' tick at the end only raises the counter.
                    If Paketzähler < MaxPaketzähler + 1 Then
                        TH = Profibus.Make_New_TA125_Handshake(RS232_Paket(Paketzähler), CInt(CB_PageRecall.Text), (Me.LB_DO.TopIndex <> 0S))
                        Retrycounter = 0
                    End If
                    inc(Paketzähler)
                Else
                    Dim Index As Integer
                    Select Case RetMsg.Length
                        ' With fewer than 2 reply characters the cycle goes back to the sync
                        ' telegram "." and counts retries. The counter starts at 0 and is raised
                        ' after each check, so the message appears on the 11th short reply in a
                        ' row.
                        Case Is < 2
                            TH = Profibus.Make_New_TA125_Handshake(".", 0, (Me.LB_DO.TopIndex <> 0S))
                            Me.StatusBar_main.Panels(2).Text = "Sync PB_DP.." & Retrycounter
                            If Retrycounter > 9 Then
                                MsgBox(DP_Fehlermeldungen1)
                                Retrycounter = 0
                                CB_online.Checked = False
                            Else
                                inc(Retrycounter)
                            End If
                        Case Else
                            ' A longer reply that was not acknowledged is checked for Chr(22) at
                            ' index 5. There it is treated as the diagnostic telegram header of a
                            ' slave not ready for data exchange, and the cycle goes offline.
                            Index = RetMsg.LastIndexOf(Chr(22))
                            Select Case Index
                                Case 5 'Telegrammheader erkannt- Sicher diag diese Bedingung
                                    MsgBox(DP_Fehlermeldungen2)
                                    CB_online.Checked = False
                                Case Else
                                    Me.StatusBar_main.Panels(2).Text = "Sending data"
                            End Select
                    End Select
                End If
                If MaxPaketzähler > 1 Then
                    ' Progress counts two extra steps for the sync and final acks. Example:
                    ' MaxPaketzähler 4 and Paketzähler 3 gives 3 / 6 = 50 %.
                    Me.StatusBar_main.Panels(0).Text = FormatPercent(Paketzähler / (MaxPaketzähler + 2), , , , )
                Else
                    Me.StatusBar_main.Panels(0).Text = FormatPercent(0, , , , )
                End If

                ' Done when every packet plus the final step was acknowledged, or on TabPage2
                ' after the one recall handshake.
                If Paketzähler > (MaxPaketzähler + 1) Or ((Me.TabControl1.SelectedTab.Name() = "TabPage2") And (Paketzähler = 2)) Then
                    CB_online.Checked = False
                    Me.StatusBar_main.Panels(0).Text = FormatPercent(1, , , , )
                    Me.StatusBar_main.Panels(1).Text = "Accomplished"
                    CB_online.Checked = False
                Else
                    Me.StatusBar_main.Panels(1).Text = "Serial busy"
                End If

                Timer_Profibus_zyklus.Enabled = CB_online.Checked

        End Select
    End Sub

    ''' <summary>
    ''' Updates the twelve DI toolbar buttons from a reply already converted by DecString2HexString.
    ''' Where the state sits in RawData depends on the protocol.
    ''' </summary>
    Public Sub Akt_DI_Felder(ByVal RawData As String)
        Dim Wert As Integer
        Dim Wert2 As Integer
        Dim Wert3 As String
        Static CommErrorCounter As Byte
        Select Case Global_Busprotokoll
            Case 0
                ' STX/ETX: only the first byte counts, and the buttons are cleared first so at
                ' most one stays pushed. 8 selects button 0, 13 button 1, and 48..57 select
                ' buttons 2..11, for example 50 gives 50 - 48 + 2 = 4.
                Wert = Convert.ToInt32(HexString2DecZahl(Mid(RawData, 1S, 2S)))
                Dim z As Integer
                For z = 0 To 11 Step 1
                    TB_DI.Buttons.Item(z).Pushed = False
                Next
                Select Case Wert
                    Case 8
                        Me.TB_DI.Buttons.Item(0).Pushed = True

                    Case 13
                        Me.TB_DI.Buttons.Item(1).Pushed = True

                    Case Is > 47
                        If Wert < 59 Then
                            Me.TB_DI.Buttons.Item(Wert - 48 + 2).Pushed = True
                        End If
                End Select


            Case 1
                ' Modbus: characters 7..10 form a 16-bit value whose bit z sets button z. Example:
                ' value 5 pushes buttons 0 and 2 and releases the rest.
                Wert = Convert.ToInt32(HexString2DecZahl(Mid(RawData, 7S, 4S)))
                Dim z As Integer
                For z = 0 To 11 Step 1
                    TB_DI.Buttons.Item(z).Pushed = CBool(Wert And CInt(2 ^ z))
                Next

            Case 2
                ' Profibus: the same bit mapping, with the value read from characters 19..22.
                Wert2 = Convert.ToInt32(HexString2DecZahl(Mid(RawData, 19, 4)))
                Dim z As Integer
                For z = 0 To 11 Step 1
                    TB_DI.Buttons.Item(z).Pushed = CBool(Wert2 And CInt(2 ^ z))
                Next
                ' CommErrorCounter is only read here and stays 0. Label_DI therefore changes
                ' whenever the byte at characters 15..16 is nonzero, showing the byte at 17..18 as
                ' a decimal number.
                If CommErrorCounter <> HexString2DecZahl(Mid(RawData, 15S, 2S)) Then

                    Wert3 = CStr(HexString2DecZahl(Mid(RawData, 17S, 2S)))
                    Me.Label_DI.Text = "DI:" & Wert3

                End If
        End Select
    End Sub

    Private Sub ToolBar1_ButtonClick(ByVal sender As System.Object, ByVal e As System.Windows.Forms.ToolBarButtonClickEventArgs) Handles ToolBar1.ButtonClick
        ToolBar1.Capture = False   'Mono: die Toolbar hielte die Maus sonst bis zum Ende des Befehls, Cancel im Upload bek�me keinen Klick
        ' The dispatch uses the button caption, so renaming a toolbar button's text disconnects
        ' it.
        Select Case e.Button.Text
            Case "New"
                Call Toolbar_New()
            Case "Open"
                Call File_Open(TextBoxPage, Nothing)
            Case "Save"
                Call File_save(TextBoxPage, Nothing)
            Case "Print"
                ' Print only starts SendeTimer, whose tick switches it off again.
                SendeTimer.Enabled = True
            Case "XXL"
                Call Toggle_Grosstext()
            Case "2Hz"
                ' Wraps the selection in the blink code and Code_Normaltext. Example: in "ABCD"
                ' with "BC" selected (start 1, length 2) the text becomes "A" & Code_2Hz & "BC" &
                ' Code_Normaltext & "D". Nothing happens without a selection.
                If Me.TextBoxPage.SelectionLength <> 0 Then
                    Me.TextBoxPage.Text = Mid(Me.TextBoxPage.Text, 1, Me.TextBoxPage.SelectionStart) & _
                    Code_2Hz & Me.TextBoxPage.SelectedText & _
                    Code_Normaltext & Mid(Me.TextBoxPage.Text, Me.TextBoxPage.SelectionStart + Me.TextBoxPage.SelectionLength + 1)
                End If
            Case "4Hz"
                If Me.TextBoxPage.SelectionLength <> 0 Then
                    Me.TextBoxPage.Text = Mid(Me.TextBoxPage.Text, 1, Me.TextBoxPage.SelectionStart) & _
                    Code_4Hz & Me.TextBoxPage.SelectedText & _
                    Code_Normaltext & Mid(Me.TextBoxPage.Text, Me.TextBoxPage.SelectionStart + Me.TextBoxPage.SelectionLength + 1)
                End If
            Case "SetV"
                Call Insert_Variables2TextboxPage()
            Case "Vari"
                TextBoxVari_DoubleClick("", Nothing)
            Case "CHK"
                Call Check_connection2TA125()
            Case "UPL"
                Call UploadPages2TA125()
            Case "CLP"
                Call Clear_all_Pages_in_TA125()
            Case "CDO"
                Call SetTA125DigOutput("c")
            Case "ODO"
                Call SetTA125DigOutput("o")
        End Select
    End Sub

    ''' <summary>
    ''' Starts an empty document. Cancel in the save prompt aborts, while Yes saves first and then
    ''' clears anyway. Text box, all pages, title and variables are reset.
    ''' </summary>
    Private Sub Toolbar_New()
        Dim Ergebnis As Integer
        If Textlink_Modified Then
            Ergebnis = MsgBox("Save Changes?", MsgBoxStyle.YesNoCancel Or MsgBoxStyle.Question)

            Select Case Ergebnis
                Case MsgBoxResult.Cancel
                    Exit Sub
                Case MsgBoxResult.Yes
                    File_save(Me.TextBoxPage, Nothing)
            End Select
        End If
        ' Clearing the box raises TextChanged, which stores the empty text and sets
        ' Textlink_Modified again.
        Me.TextBoxPage.ResetText()
        'PageArray Initialisieren
        For Ergebnis = 1 To maxSeitenAnzahl
            Page(Ergebnis) = vbNullString
        Next
        CB_Pageselect.Text = "1"
        Text = DefaultFileName
        Init_Variables()
        Call Refresh_TextBoxVari(ActualPage)
    End Sub

    ''' <summary>
    ''' A page has at most one Code_Grosstext. The toggle puts it at the very start or removes the
    ''' first one found, wherever it is.
    ''' </summary>
    Private Sub Toggle_Grosstext()
        Dim strtext As String = Me.TextBoxPage.Text
        Dim PositionChr17 As Integer

        PositionChr17 = strtext.IndexOf(Code_Grosstext)
        If PositionChr17 = -1 Then
            strtext = Me.TextBoxPage.Text()
            strtext = Code_Grosstext & strtext 'Grosse Schrift einschalten an ERSTER POSITION
            Me.TextBoxPage.Text = strtext

        Else
            strtext = Me.TextBoxPage.Text()
            Me.TextBoxPage.Text = strtext.Remove(PositionChr17, 1)
        End If
    End Sub
    ''' <summary>
    ''' Anf holds the requested state ("o" or "c"), and one letter for the current state of the page
    ''' is appended: "c" if Code_DC is present, else "o" if Code_DO is present, else "n". Example:
    ''' request "c" on a page holding Code_DO gives "co", which removes Code_DO and puts Code_DC in
    ''' front.
    ''' </summary>
    Private Sub SetTA125DigOutput(ByVal Anf As String)
        Dim strtext As String = Me.TextBoxPage.Text
        Dim PositionChr20, PositionChr21 As Integer

        ' PositionChr20 holds the index of Code_DC and PositionChr21 that of Code_DO. Code_DC is
        ' checked first, so a page holding both is treated as "c".
        PositionChr20 = strtext.IndexOf(Code_DC)
        If PositionChr20 = -1 Then
            PositionChr21 = strtext.IndexOf(Code_DO)
            If PositionChr21 = -1 Then
                Anf &= "n"
            Else
                Anf &= "o"
            End If
        Else
            Anf &= "c"
        End If

        Select Case Anf
            Case "on"
                'DO-Öffner einschalten
                strtext = Code_DO & strtext
                Me.TextBoxPage.Text = strtext

            Case "cn"
                'DO-Schließer einschalten
                strtext = Code_DC & strtext
                Me.TextBoxPage.Text = strtext

            ' Asking for the state that is already set switches the output code off, so the button
            ' works as a toggle.
            Case "oo"
                'DO-Öffner ausschalten
                Me.TextBoxPage.Text = strtext.Remove(PositionChr21, 1)
            Case "co"
                strtext = strtext.Remove(PositionChr21, 1)
                strtext = Code_DC & strtext
                Me.TextBoxPage.Text = strtext
            Case "oc"
                strtext = strtext.Remove(PositionChr20, 1)
                strtext = Code_DO & strtext
                Me.TextBoxPage.Text = strtext
            Case "cc"
                'DO-Schließer ausschalten
                Me.TextBoxPage.Text = strtext.Remove(PositionChr20, 1)
            Case Else
        End Select


    End Sub
    ''' <summary>
    ''' Opens the variable dialog as "Set Variable". Only after OK does it append Code_Variable and
    ''' the digit of ActualVari to the end of the page, not at the caret.
    ''' </summary>
    Private Sub Insert_Variables2TextboxPage()
        Dim dlgOpt As VariForm

        dlgOpt = New VariForm
        With dlgOpt
            .Text = "Set Variable"
            .ShowDialog()
        End With
        If dlgOpt.Ok_pressed Then
            Me.TextBoxPage.SelectionStart = Me.TextBoxPage.TextLength
            Me.TextBoxPage.SelectionLength = 0
            Me.TextBoxPage.SelectedText = Code_Variable & ActualVari
            ' Numbering wraps after Max_Vari. Example: with ActualVari = 8 the marker is
            ' Code_Variable & "8" and the next insert uses 1. The number always stays one digit,
            ' as the preview and Sendetext_generieren expect.
            If ActualVari = Max_Vari Then
                ActualVari = 1
            Else
                inc(ActualVari)
            End If

        End If
        dlgOpt.Dispose()
        Call Refresh_TextBoxVari(ActualPage)

    End Sub

    ''' <summary>
    ''' Lists the page's variables two per line, V1|V2, V3|V4, V5|V6 and V7|V8, with the left value
    ''' padded to 20 characters. The list is shown only when V1 has content, otherwise the box is
    ''' cleared.
    ''' </summary>
    Private Sub Refresh_TextBoxVari(ByVal pageNr As Byte)
        Dim i As Integer
        'Werte bekommen
        If TLVariable(1, pageNr).Inhalt <> "" Then
            Me.TextBoxVari.Text = "V1" & "=" & TLVariable(1, pageNr).Inhalt.PadRight(20) & " |" _
            & "V2" & "=" & TLVariable(2, pageNr).Inhalt

            ' The loop runs for i = 3, 5 and 7 and reads i + 1 up to 8, so it relies on Max_Vari
            ' being even.
            For i = 3 To Max_Vari Step 2
                Me.TextBoxVari.AppendText(CR)
                Me.TextBoxVari.AppendText(LF)

                Me.TextBoxVari.AppendText("V" & CStr(i) & "=" & TLVariable(i, pageNr).Inhalt.PadRight(20) & " |" _
                    & "V" & CStr(i + 1) & "=" & TLVariable(i + 1, pageNr).Inhalt)
            Next
        Else
            Me.TextBoxVari.Clear()
        End If
    End Sub

    ''' <summary>
    ''' Asks SBasisDiag.Verbindungschnelltest for the selected protocol and reports the result. On a
    ''' failed check CB_online is unchecked, which also stops a running Profibus cycle.
    ''' </summary>
    Private Sub Check_connection2TA125()
        Dim SerialDiag As SBasisDiag
        Dim chkvar As String
        Dim msgvar As String

        SerialDiag = New SBasisDiag
        Me.StatusBar_main.Panels(2).Text = "Scanning.."
        Select Case Global_Busprotokoll
            Case 0
                'Ack bei Stx/ETX +
                chkvar = SerialDiag.Verbindungschnelltest(0)

                ' For STX/ETX and Modbus only the first character of the result is compared with
                ' the acknowledge code.
                If Asc(chkvar) = TA_Ack Then
                    Me.StatusBar_main.Panels(2).Text = "Online"
                    MsgBox("Connection to TA125 is ok")
                Else
                    Me.StatusBar_main.Panels(2).Text = "Offline"
                    MsgBox("No Connection to TA125")
                    CB_online.Checked = False
                End If
            Case 1
                chkvar = SerialDiag.Verbindungschnelltest(1)

                If Asc(chkvar) = TA_Ack Then
                    Me.StatusBar_main.Panels(2).Text = "Online"
                    MsgBox("Connection to TA125 is ok")
                Else
                    Me.StatusBar_main.Panels(2).Text = "Offline"
                    MsgBox("No Connection to TA125")
                    Me.CB_online.Checked = False
                End If
            Case 2
                chkvar = SerialDiag.Verbindungschnelltest(2)


                ' For Profibus the whole result string is compared: Chr(TA_Ack) means ready, "1"
                ' no answer, "2" answering but not ready. Anything else is reported like no
                ' answer.
                Select Case chkvar
                    Case "" & Chr(TA_Ack)
                        Me.StatusBar_main.Panels(2).Text = "Online"
                        MsgBox("Connection to TA125 PB-DP is ok" & vbLf & vbLf & "Diagnostics : Slave is ready for data exchange")
                    Case "" & TA_keineAntwort
                        Me.StatusBar_main.Panels(2).Text = "Offline"
                        MsgBox(DP_Fehlermeldungen1)
                        CB_online.Checked = False
                    Case "" & TA_Nack
                        msgvar = "Connection to TA125 PB-DP is ok" & vbLf & vbLf & "Slave is not ready" & vbLf & vbLf & "Try to Init the slave?"
                        Me.StatusBar_main.Panels(2).Text = "Offline"
                        Dim MsgboxResult As MsgBoxResult

                        Dim e As System.EventArgs = EventArgs.Empty
                        MsgboxResult = MsgBox(msgvar, MsgBoxStyle.YesNo)
                        ' On Yes the slave is initialized through the dialog's own button handler,
                        ' with its protocol set to Profibus first, and CB_online is checked so the
                        ' cycle timer starts. The init button's caption is then shown as the
                        ' result.
                        If MsgboxResult = MsgBoxResult.Yes Then
                            SerialDiag.ZW_Busprotokoll = SBasisDiag.Busprotocol.profibus
                            SerialDiag.Button_initSlave_Click(MsgboxResult, e)
                            CB_online.Checked = True
                            MsgBox(SerialDiag.Button_initSlave.Text)

                        Else
                            CB_online.Checked = False
                        End If

                    Case Else
                        Me.StatusBar_main.Panels(2).Text = "Offline"
                        MsgBox(DP_Fehlermeldungen1)
                        CB_online.Checked = False
                End Select
        End Select


    End Sub

    ''' <summary>
    ''' Sends every non-empty page to the device, each as an ESC "[nt" store command followed by its
    ''' translated text between STX and ETX. Profibus goes through the timer cycle, the other
    ''' protocols through Send_Text2TA125. Afterwards the previous ActualPage is restored and the
    ''' packet count and elapsed seconds are shown.
    ''' </summary>
    Private Sub UploadPages2TA125()
        Dim SerialDiag As SBasisDiag
        Dim iLoop, Sendepages As Integer
        Dim strOutPut As String
        Dim pstart As Integer
        Dim Uploadpak_zähler As Integer
        Dim uploadbox As Busy_Box
        uploadbox = New Busy_Box
        Dim onlinestatus As Boolean
        Dim SaveActualPage As Integer
        Dim Zeitstamp_start, zeitstamp_end As Date
        SerialDiag = New SBasisDiag
        ' Uploading is refused on TabPage2.
        If Me.TabControl1.SelectedTab.Name = "TabPage2" Then
            MsgBox("Upload from this slider not possible - Change to Edit", MsgBoxStyle.Critical)
            Exit Sub
        End If
        'Save previos_Page_status
        SaveActualPage = ActualPage
        Zeitstamp_start = Now
        'Sendepages berechnen
        Sendepages = 0
        ' Counts the non-empty pages first, so the progress label and bar can show "page k of n".
        For iLoop = 1 To maxSeitenAnzahl
            If Page(iLoop) <> "" Then inc(Sendepages)
        Next iLoop
        pstart = 1
        Uploadpak_zähler = 0
        'Block für Profibus-active
        Me.StatusBar_main.Panels(2).Text = "Uploading"
        'Anlegen und starten
        uploadbox.Text = "Uploading Pages to TA125"
        uploadbox.Label1.Text = "Starting ..."
        uploadbox.Show()
        uploadbox.ProgressBar1.Maximum = Sendepages
        Select Case Global_Busprotokoll
            Case 2

                strOutPut = ""
                Eingabe_elemente_Sperren(False)
                Zeitstamp_start = Now
                'Slave-Diag vor dem Start checken und anzeigen
                If Asc(SerialDiag.Verbindungschnelltest(Global_Busprotokoll)) <> TA_Ack Then
                    MsgBox("TA125 is not ready for uploading", MsgBoxStyle.Critical)
                    uploadbox.Close()
                    Eingabe_elemente_Sperren(True)
                    Exit Sub
                End If


                onlinestatus = Me.CB_online.Checked
                Me.CB_online.Checked = True
                ' The recall box text becomes the page number carried in the handshake telegrams.
                Me.CB_PageRecall.Text = "0"
                StopBefehl = False

                For iLoop = 1 To maxSeitenAnzahl
                    If Page(iLoop) <> "" Then
                        uploadbox.Label1.Text = "Upload Page " & CStr(pstart) & " of " & Str(Sendepages) & " (" _
                        & FormatPercent(pstart / Sendepages, 0) & ")"
                        uploadbox.ProgressBar1.Value = pstart
                        inc(pstart)

                        ' Sendetext_generieren reads variable settings from TLVariable(_,
                        ' ActualPage), so ActualPage must be the page being sent.
                        ActualPage = CByte(iLoop)
                        strOutPut = ESC & "[" & CStr(iLoop) & "t" & STX & Sendetext_generieren(Clear_Page & Me.Page(iLoop)) & ETX
                        Paketzähler = 1
                        MaxPaketzähler = 1
                        Blinder_Packetteiler(strOutPut, Profibus_Packetgroesse)


                        ' Waits while pumping the message loop. Timer ticks and clicks, such as
                        ' one that sets StopBefehl, run inside this loop. It ends when the timer
                        ' has passed the last packet or has stopped, after a port failure, too
                        ' many retries or going offline.
                        Do
                            Application.DoEvents()
                        Loop Until Paketzähler > MaxPaketzähler Or Not Timer_Profibus_zyklus.Enabled    '--> der Zyklus stoppt, wenn der Slave nicht mehr antwortet
                        Uploadpak_zähler += Paketzähler
                    End If
                    ' A stopped timer also ends the whole upload, so pages after a failed one are
                    ' not sent.
                    If StopBefehl Or Not Timer_Profibus_zyklus.Enabled Then Exit For
                Next iLoop
                uploadbox.Close()
                Eingabe_elemente_Sperren(True)
                Me.StatusBar_main.Panels(2).Text = ""
                Me.CB_online.Checked = True
            Case Else

                SendeTimer.Enabled = False
                Eingabe_elemente_Sperren(False)
                StopBefehl = False

                uploadbox.Text = "Uploading Pages to TA125"
                uploadbox.Show()

                For iLoop = 1 To maxSeitenAnzahl
                    If Page(iLoop) <> "" Then
                        uploadbox.Label1.Text = "Upload Page " & CStr(pstart) & " of " & Str(Sendepages) & " (" _
                         & FormatPercent(pstart / Sendepages, 0) & ")"
                        uploadbox.ProgressBar1.Value = pstart
                        inc(pstart)

                        ActualPage = CByte(iLoop)
                        ' Send_Text2TA125 returns the packet count as text from Str, such as " 3",
                        ' and Val turns it back into a number. A blocked or failed call returns
                        ' "", which adds 0.
                        Uploadpak_zähler += CInt(Val(Send_Text2TA125(ESC & "[" & CStr(iLoop) & "t" & STX & Clear_Page & Sendetext_generieren(Page(iLoop)) & ETX)))
                        ' After each page the display shows a "Page n received" message, which the
                        ' next page's Clear_Page removes.
                        Send_Text2TA125(Clear_Page & ESC_CursorDown & "Page " & Str(iLoop) & " received")
                    End If
                    If StopBefehl Then Exit For
                Next iLoop
                uploadbox.Close()
                ' Clears the display after the last page.
                Send_Text2TA125(Clear_Page & " ")
                Eingabe_elemente_Sperren(True)
                Me.StatusBar_main.Panels(2).Text = ""

                SendeTimer.Enabled = CB_online.Checked
        End Select

        'Backup der vorher eingelesen page
        ActualPage = CByte(SaveActualPage)
        zeitstamp_end = Now
        Me.StatusBar_main.Panels(2).Text = "Packets: " & Str(Uploadpak_zähler) & " / " & CStr(DateDiff(DateInterval.Second, Zeitstamp_start, zeitstamp_end)) & "sek."
    End Sub

    ''' <summary>
    ''' After a confirmation, overwrites all 255 pages in the device with empty text (ESC "[nt"
    ''' followed by STX and ETX), page by page, with progress shown in a Busy_Box. The online state
    ''' from before is restored at the end.
    ''' </summary>
    Private Sub Clear_all_Pages_in_TA125()
        Dim erasebox As Busy_Box
        Dim i As Integer
        Dim onlinestatus As Boolean
        Dim SerialDiag As SBasisDiag

        erasebox = New Busy_Box
        SerialDiag = New SBasisDiag
        i = CInt(MsgBox("Are you sure to erase all Pages on TA125?", MsgBoxStyle.YesNo Or MsgBoxStyle.Exclamation))
        If i = CInt(MsgBoxResult.Yes) Then
            Select Case Global_Busprotokoll
                Case 0, 1
                    onlinestatus = Me.CB_online.Checked
                    Me.CB_online.Checked = False
                    StopBefehl = False
                    Me.StatusBar_main.Panels(2).Text = "Erasing .."
                    erasebox.Text = "Erasing Pages in TA125"
                    erasebox.Show()

                    For i = 1 To maxSeitenAnzahl
                        ' The percentage uses 256 as divisor, so page 128 shows 50 % and page 255
                        ' about 100 %.
                        erasebox.Label1.Text = "Erase Page " & CStr(i) & Chr(10) & Chr(10) & "(" _
                        & FormatPercent(i / 256, 0) & ")"
                        erasebox.ProgressBar1.Value = i
                        Me.StatusBar_main.Panels(2).Text = "Erase Page " & CStr(i)
                        Call Send_Text2TA125(ESC & "[" & CStr(i) & "t" & STX & ETX)

                        If StopBefehl Then Exit For
                    Next i
                    erasebox.Close()
                    Me.StatusBar_main.Panels(2).Text = ""
                    Me.CB_online.Checked = onlinestatus
                Case 2
                    ' Profibus erasing starts only when the slave reports ready, then queues one
                    ' packet per page and waits for the timer cycle as the upload does.
                    If Asc(SerialDiag.Verbindungschnelltest(Global_Busprotokoll)) <> TA_Ack Then
                        MsgBox("TA125 is not ready for erasing pages", MsgBoxStyle.Critical)
                        Exit Sub
                    End If


                    onlinestatus = Me.CB_online.Checked
                    Me.CB_online.Checked = True
                    Me.CB_PageRecall.Text = "0"
                    Eingabe_elemente_Sperren(False)
                    StopBefehl = False
                    Me.StatusBar_main.Panels(2).Text = "Erasing .."
                    erasebox.Text = "Erasing Pages in TA125"
                    erasebox.Show()

                    For i = 1 To maxSeitenAnzahl
                        erasebox.Label1.Text = "Erase Page " & CStr(i) & Chr(10) & Chr(10) & "(" _
                        & FormatPercent(i / 256, 0) & ")"
                        erasebox.ProgressBar1.Value = i
                        Paketzähler = 1
                        MaxPaketzähler = 1
                        Blinder_Packetteiler(ESC & "[" & CStr(i) & "t" & STX & ETX, Profibus_Packetgroesse)

                        Do
                            Application.DoEvents()
                        Loop Until Paketzähler > MaxPaketzähler Or Not Timer_Profibus_zyklus.Enabled

                        If StopBefehl Or Not Timer_Profibus_zyklus.Enabled Then Exit For
                    Next i
                    erasebox.Close()
                    Eingabe_elemente_Sperren(True)

                    Me.StatusBar_main.Panels(2).Text = ""
                    Me.CB_online.Checked = onlinestatus
            End Select
        End If
    End Sub

    ''' <summary>
    ''' Loads the chosen file into RTFBox_Anzeige as RTF. A file the RichTextBox cannot load throws,
    ''' and the message box reports it. On success the title becomes the path that Menu_Save_click
    ''' later writes to.
    ''' </summary>
    Private Sub File_Open(ByVal sender As Object, ByVal e As System.EventArgs)
        OpenFileDialog1.Filter = Dateifilter
        If OpenFileDialog1.ShowDialog = DialogResult.OK Then
            Try
                RTFBox_Anzeige.LoadFile(OpenFileDialog1.FileName)
                Text = OpenFileDialog1.FileName
                Call DateiInhalt2PageArray_u_VariArray()    '--> PageText und Variablen in Seite und Array
                Textlink_Modified = False
            Catch ex As Exception
                MsgBox("File is not compartible, because" & vbLf & ex.Message, MsgBoxStyle.Critical)
            End Try
        End If

    End Sub

    ''' <summary>
    ''' The dialog result is not checked. A cancelled new dialog leaves FileName empty, so nothing
    ''' is written. On save the RTF box is filled with the file text, written as RTF, and then
    ''' turned back into the preview.
    ''' </summary>
    Private Sub File_save(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim FileSaveTemp As SaveFileDialog
        FileSaveTemp = New SaveFileDialog
        FileSaveTemp.Filter = Dateifilter
        FileSaveTemp.ShowDialog()
        If FileSaveTemp.FileName <> "" Then

            Call PageArray_u_VariArray2rtfBox()                         '--> Seite in RTFBox
            Me.RTFBox_Anzeige.SaveFile(FileSaveTemp.FileName, RichTextBoxStreamType.RichText)
            Text = FileSaveTemp.FileName
            Textlink_Modified = False
            Vorschau_erstellen()
        End If
    End Sub

    ''' <summary>
    ''' Order matters: the page text is parsed first, because Vari_felder_laden replaces the RTF box
    ''' text with the variable section only.
    ''' </summary>
    Private Sub DateiInhalt2PageArray_u_VariArray()
        Array.Clear(Page, 0, Page.Length)                               '--> Seiten und Variablen leeren wie bei New
        Init_Variables()
        Call PagetexteAusDateiLaden()
        Call Vari_felder_laden()                                        '--> Vari Page und Variablen aus RTFBox in Array
        Call PageArray2TextBox()                                        '--> gewählte Seite aus der Datei, sonst schreibt der Wechsel die alte hinein
        CB_Pageselect.Text = "1"                                        '--> Erste Seite ausgeben
        Call Vorschau_erstellen()
        ActualPage = 1
    End Sub

    ''' <summary>
    ''' Splits the loaded file text into Page() using the Pagetext markers. Example:
    ''' "%TA125-Pagetext3" &amp; LF &amp; "HELLO" &amp; LF &amp; "%TA125-Pagetext7"... gives Page(3)
    ''' = "HELLO". The page number is whatever Seitenfilter returns for the text between marker and
    ''' line end.
    ''' </summary>
    Public Sub PagetexteAusDateiLaden()

        Dim NextpageZ As Integer
        Dim index As Integer
        Dim i As Integer
        Dim temppage As Short
        Dim Buffer(maxTextanzeigeZeilenlength * 25) As Char
        Dim temppageStr As String
        Dim VarStartstelle As Integer

        ' Parsing runs only up to the variable marker. Without that marker the loop below never
        ' runs, because index 0 is not below -1.
        VarStartstelle = Me.RTFBox_Anzeige.Find(SuperZeichen_VariStart)
        'Bereich für Text
        NextpageZ = Me.RTFBox_Anzeige.Find(SuperZeichen_Pagedefinition)

        If NextpageZ = -1 Then
            'Datei ist leer
            Exit Sub
        End If

        Do While index < VarStartstelle
            NextpageZ += Len(SuperZeichen_Pagedefinition)
            ' The text from the end of the marker to the next LF holds the page number.
            index = Me.RTFBox_Anzeige.Text.IndexOf(vbLf, NextpageZ)
            Me.RTFBox_Anzeige.Select(NextpageZ, index - NextpageZ)
            temppage = Seitenfilter(Me.RTFBox_Anzeige.SelectedText)
            NextpageZ = Me.RTFBox_Anzeige.Text.IndexOf(vbLf, NextpageZ)
            ' The page text ends at the next page marker or, for the last page, at the variable
            ' marker. That end index also drives the loop condition.
            index = Me.RTFBox_Anzeige.Find(SuperZeichen_Pagedefinition, NextpageZ - 1, RichTextBoxFinds.None)
            If index = -1 Then
                'Letzte Seite: Ende ist der Variablenbereich
                index = Me.RTFBox_Anzeige.Find(SuperZeichen_VariStart, NextpageZ - 1, RichTextBoxFinds.None)
            End If
            ' The selection starts after the LF following the number and stops one character
            ' before the next marker, so the line break written in front of each marker is not
            ' part of the page.
            Me.RTFBox_Anzeige.Select(NextpageZ + 1, index - (NextpageZ + 2))
            Buffer = CType(Me.RTFBox_Anzeige.SelectedText, Char())
            temppageStr = ""
            For i = 0 To Buffer.Length - 1
                Select Case Buffer(i)
                    ' The RichTextBox text separates lines with LF alone, and the edit box expects
                    ' CRLF, so each LF is widened here.
                    Case Chr(10)
                        temppageStr &= vbCrLf
                    Case Else
                        temppageStr &= Buffer(i)
                End Select
            Next
            Page(temppage) = temppageStr
            NextpageZ = index 'Da größer hinten lesen
        Loop
    End Sub

    ''' <summary>
    ''' Reads the variable section into TLVariable. "Page n" lines set the current page, and each
    ''' other non-empty line fills one variable of that page from fixed columns. Example: in "1  ;
    ''' 4; 1;ABC" the number is in columns 1..3, the length in 5..6, the type in 8..9 and the
    ''' content from column 11, at most 32 characters.
    ''' </summary>
    Public Sub Vari_felder_laden()
        Dim a As Integer
        Dim Bufferrtb() As String
        Dim pagenr As Byte
        Dim varinr As Integer
        Dim VariForm As VariForm
        Dim Vari_start As Integer


        VariForm = New VariForm
        Vari_start = Me.RTFBox_Anzeige.Find(SuperZeichen_VariStart)
        If Vari_start = -1 Then
            'Ist nicht da
            MsgBox("No variables in file")
            Exit Sub
        End If
        ' Skips the marker and the line break after it. The selection length may reach past the
        ' end of the text.
        Me.RTFBox_Anzeige.Select(Vari_start + Len(SuperZeichen_VariStart) + 1S, Me.RTFBox_Anzeige.TextLength())

        ' Replaces the whole RTF box text with the variable section. The page text is gone from
        ' the box after this line.
        Me.RTFBox_Anzeige.Text = Me.RTFBox_Anzeige.SelectedText
        Bufferrtb = Me.RTFBox_Anzeige.Lines

        For a = 0 To Bufferrtb.GetUpperBound(0)
            If Mid(Bufferrtb(a), 1S, VariablenVonPage.Length) = VariablenVonPage Then
                ' Mid from column 5 starts at the space of "Page ", so "Page 12" yields " 12" and
                ' CByte gives 12.
                pagenr = CByte(Mid(Bufferrtb(a), VariablenVonPage.Length, 4S))
            ElseIf Bufferrtb(a) <> "" Then
                varinr = CInt(Mid(Bufferrtb(a), 1S, 3S))
                TLVariable(varinr, pagenr).Inhalt = Mid(Bufferrtb(a), 11S, 32S)
                TLVariable(varinr, pagenr).VTyp = CByte(Mid(Bufferrtb(a), 8S, 2S))
                TLVariable(varinr, pagenr).VLaenge = CByte(Mid(Bufferrtb(a), 5S, 2S))
                ' Each variable read is also passed to VariForm.Variablen_Typ_Test_u_write
                ' together with its type and content.
                VariForm.Variablen_Typ_Test_u_write(TLVariable(varinr, pagenr), TLVariable(varinr, pagenr).VTyp, TLVariable(varinr, pagenr).Inhalt, VariForm.V1)
            End If
        Next
        Call Refresh_TextBoxVari(ActualPage)
    End Sub

    ''' <summary>
    ''' Builds the file text in RTFBox_Anzeige: a red marker line and the black text for each
    ''' non-empty page, then the red variable marker and, for each page 1..255, a "Page n" line with
    ''' one line per variable that has content. Parsing uses only the text. The colours are for
    ''' reading the file.
    ''' </summary>
    Public Sub PageArray_u_VariArray2rtfBox()
        Dim i As Integer
        Dim j As Integer
        ' The page being edited is stored first, so unsaved edits are part of the file.
        Call TextBox2PageArray()
        Me.RTFBox_Anzeige.Text = ""
        'Textpages auslesen in rtf machen
        For i = 1S To maxSeitenAnzahl
            If Page(i) <> vbNullString Then
                With Me.RTFBox_Anzeige
                    .SelectionColor = Color.Red
                    .SelectedText = vbCrLf & SuperZeichen_Pagedefinition & CStr(i) & vbCrLf 'Specherzeichen
                    .SelectionColor = Color.Black
                    .SelectedText = Page(i)
                End With
            End If
        Next
        ' variablen in die rtf machen
        With Me.RTFBox_Anzeige
            .SelectionColor = Color.Red
            .SelectedText = vbCrLf & SuperZeichen_VariStart & vbCrLf 'Specherzeichen
            For j = 1S To maxSeitenAnzahl
                .SelectedText = VariablenVonPage & CStr(j) & vbCrLf
                For i = 1S To Max_Vari
                    If TLVariable(i, j).Inhalt <> vbNullString Then
                        ' The column layout written here is the one Vari_felder_laden reads by
                        ' position, so both must change together.
                        .SelectedText = CStr(i) & "  ;" & FillUpWithChars(CStr(TLVariable(i, j).VLaenge), " ", 2) & ";" & FillUpWithChars(CStr(TLVariable(i, j).VTyp), " ", 2) & ";" & TLVariable(i, j).Inhalt & vbCrLf
                    End If
                Next
            Next
        End With
    End Sub

    ''' <summary>
    ''' Turns edit text into the device string. Each Code_ character becomes its ESC sequence,
    ''' variable markers become ESC "[n;len;nk;typV" using TLVariable of ActualPage, and every other
    ''' character is copied unchanged.
    ''' </summary>
    Public Function Sendetext_generieren(ByVal EinStr As String) As String
        Dim Sendestr As String
        Dim index As Integer
        Dim varinr As Integer

        Sendestr = ""
        For index = 1 To EinStr.Length
            Select Case Mid(EinStr, index, 1)
                Case Code_2Hz
                    'Blink-Begin
                    Sendestr &= ESC_BlinkenEin
                Case Code_4Hz
                    'Schnell-Blink-Ein
                    Sendestr &= ESC_SchnellBlinkenEin
                Case Code_Normaltext
                    'Blink-Aus
                    Sendestr &= ESC_BlinkenAus
                Case Code_Grosstext
                    'Groß-Text-Ein
                    Sendestr &= ESC_GrossTextEin

                Case Code_DO
                    'DO-Öffner einschalten
                    Sendestr &= ESC_DAoffen

                Case Code_DC
                    'DO-Schließer einschalten
                    Sendestr &= ESC_DAgeschlossen
                Case Code_RechterRand
                    ' The marker and the next two characters are skipped, as the For adds one
                    ' more. Example: "ABC" & Code_RechterRand & CR & LF & "DEF" is sent as
                    ' "ABCDEF", so a full line wraps on the display without a line break.
                    index += 2
                Case Code_Variable
                    ' A missing digit after the marker falls back to variable 1, and the next
                    ' character is still skipped.
                    If IsNumeric(Mid(EinStr, index + 1, 1)) Then
                        varinr = CInt(Mid(EinStr, index + 1, 1))
                    Else
                        varinr = 1
                    End If
                    Sendestr &= ESC & "[" & CStr(varinr) & ";" & CStr(TLVariable(varinr, ActualPage).VLaenge) & ";" & CStr(TLVariable(varinr, ActualPage).Nkomma) & ";" & CStr(TLVariable(varinr, ActualPage).VTyp) & "V"
                    inc(index)
                Case Else
                    Sendestr &= Mid(EinStr, index, 1)
            End Select
        Next
        Return Sendestr
    End Function

    ''' <summary>
    ''' Builds one fill command ESC "[nv" &amp; STX &amp; content &amp; ETX for each variable of
    ''' ActualPage whose VTyp is 0. Example: variable 2 with "AB" gives ESC "[2v" STX "AB" ETX.
    ''' Variables of the other types are left out.
    ''' </summary>
    Public Function Variablen_fuellen_generieren() As String
        Dim Sendestr As String
        Dim I As Integer

        Sendestr = ""
        For I = 1 To Max_Vari
            If TLVariable(I, ActualPage).VTyp = 0 Then
                'Unsichtbare Variable
                ' Vari füllen
                Sendestr &= ESC & "[" & CStr(I) & "v" & STX & TLVariable(I, ActualPage).Inhalt & ETX
            End If
        Next
        Return Sendestr
    End Function

    ''' <summary>
    ''' Splits a long STX/ETX send text into packets of at most 255 characters without cutting
    ''' through an STX...ETX block. It cuts before the last STX that is still open at the cut and
    ''' recurses on the rest.
    ''' </summary>
    Public Sub STXETX_Paketteiler(ByVal einstr As String)

        Dim ETXindex As Short
        Dim STXindex As Short
        Dim cutzsendstr As String
        ' Each piece goes to RS232_Paket(MaxPaketzähler), which is then increased. The last
        ' remainder is stored without an increase, so MaxPaketzähler ends as the index of the last
        ' packet.
        If Len(einstr) > STXETX_Packetgroesse Then

            cutzsendstr = Mid(einstr, 1S, STXETX_Packetgroesse)
            ETXindex = CShort(InStrRev(cutzsendstr, ETX))
            STXindex = CShort(InStrRev(cutzsendstr, STX))
            'Stx ist obligatorisch, wo kein STX ist kann auf keinen Fall eine ETX position haben.
            If ETXindex = 0S Then
                If STXindex = 0S Then
                    RS232_Paket(MaxPaketzähler) = cutzsendstr
                    inc(MaxPaketzähler)
                    STXETX_Paketteiler(Microsoft.VisualBasic.Right(einstr, Len(einstr) - STXETX_Packetgroesse))
                ElseIf STXindex = 1 Then
                    'Kein Buchstabe vor STX -> Paketgröße zu klein
                    MsgBox("Could't send data to TA125 packet size is to small")
                Else
                    RS232_Paket(MaxPaketzähler) = Microsoft.VisualBasic.Left(einstr, STXindex - 1S)
                    inc(MaxPaketzähler)
                    STXETX_Paketteiler(Microsoft.VisualBasic.Right(einstr, Len(einstr) - (STXindex - 1S)))
                End If
            Else
                If STXindex = 0S Then
                    MsgBox("Sendetext ist korrupt! - ETX ohne STX", MsgBoxStyle.Critical, "Fehler !")
                    Exit Sub
                ElseIf ETXindex > STXindex Then
                    RS232_Paket(MaxPaketzähler) = cutzsendstr
                    inc(MaxPaketzähler)
                    STXETX_Paketteiler(Microsoft.VisualBasic.Right(einstr, Len(einstr) - STXETX_Packetgroesse))
                Else
                    RS232_Paket(MaxPaketzähler) = Microsoft.VisualBasic.Left(einstr, STXindex - 1S)
                    inc(MaxPaketzähler)
                    STXETX_Paketteiler(Microsoft.VisualBasic.Right(einstr, Len(einstr) - (STXindex - 1S)))


                End If
            End If
        Else
            'Sendestext überschaubar
            RS232_Paket(MaxPaketzähler) = einstr

        End If
    End Sub

    ''' <summary>
    ''' Splits purely by length into RS232_Paket, starting at index MaxPaketzähler. Example: 70
    ''' characters with size 33 and MaxPaketzähler 1 give packets 1 and 2 of 33 characters and
    ''' packet 3 of 4, and MaxPaketzähler ends at 3.
    ''' </summary>
    Public Shared Sub Blinder_Packetteiler(ByVal Einstr As String, ByVal Paketgroesse As Integer)
        If Einstr.Length > Paketgroesse Then
            'Zerlegt einstr 
            RS232_Paket(MaxPaketzähler) = Microsoft.VisualBasic.Left(Einstr, Paketgroesse)
            MaxPaketzähler = MaxPaketzähler + 1
            Blinder_Packetteiler(Microsoft.VisualBasic.Right(Einstr, Len(Einstr) - Paketgroesse), Paketgroesse)
        Else
            RS232_Paket(MaxPaketzähler) = Einstr
        End If
    End Sub

    ''' <summary>
    ''' Sends a text over the selected serial protocol and waits for the replies. It returns the
    ''' packet count as a Str string, or "" when blocked, given empty text or when the port fails to
    ''' open. For protocol 2 it only opens and closes the port, because Profibus goes through the
    ''' timer cycle.
    ''' </summary>
    Private Function Send_Text2TA125(ByVal Sendetext As String) As String
        Dim iLoop As Int16
        Dim strAnswer As String
        Dim ModBus_anfrage As String
        Dim wartezeit As Integer
        Dim DoneNext As DateTime
        Dim ModBusCounter As Integer
        Dim ModBus_paketz1 As Integer
        Dim ModBus_paketz2 As Integer
        Dim SerialDiag As SBasisDiag
        SerialDiag = New SBasisDiag
        ' The DoEvents loops below let timer and UI events call this function again. While
        ' ModbusLaeuft is True such a nested call returns "" at once without sending.
        Static ModbusLaeuft As Boolean = False 'Sperrstatus für Modbus
        Send_Text2TA125 = ""
        '-------------------------
        'Dieser Abschnitt wurde so geschalten, das die Routine wiederbetreten werden kann, aber die Laufzeit niemals größer als das intervall vom Timer.
        'Früher wurde diese Funktion bereis nach 200ms gesperrt und nach beendung der funktion wieder freigegeben.

        If ModbusLaeuft Then
            'Funktion ist gesperrt
        Else

            ' Empty text sends nothing and returns "".
            If Sendetext <> "" Then
                ModbusLaeuft = True

                ModBusCounter = 0
                If SerialDiag.OpenPort(ComPort_Settings) <> -1 Then
                    StatusBar_main.Panels(1).Text = "Serial busy"

                    Select Case Global_Busprotokoll
                        Case 0
                            '################################################
                            'Block für StxETX -active
                            MaxPaketzähler = 1
                            Paketzähler = 1

                            'Sendet maximal 255 zeichen als paket, um die anzeige zu stabil zu halten.

                            '------------------------------
                            If Len(Sendetext) > STXETX_Packetgroesse Then
                                STXETX_Paketteiler(Sendetext)
                            Else
                                RS232_Paket(MaxPaketzähler) = Sendetext
                            End If


                            For iLoop = 1S To MaxPaketzähler
                                ' Each packet gets its own STX and ETX here, on top of any STX/ETX
                                ' already inside the text.
                                SerialDiag.Write2Port(STX & RS232_Paket(iLoop) & ETX)
                                If MaxPaketzähler > 1 Then Me.StatusBar_main.Panels(0).Text = FormatPercent(iLoop / MaxPaketzähler, , , , )
                                If RS232_Paket(iLoop) <> vbNullString Then
                                    ' The wait grows with packet length and shrinks with baud
                                    ' rate. With a 30-character packet at 9600 baud it is about
                                    ' 253 ms.
                                    wartezeit = CInt(200 + (2 + RS232_Paket(iLoop).Length) / ComPort_Set_typ.ioSpeed * 8 * 10 * (Serieller_Wartezeitfaktor * 20))
                                Else
                                    wartezeit = 200
                                End If
                                ' Polls until a reply arrives or the wait ends. An empty reply
                                ' after the wait counts as not acknowledged.
                                DoneNext = Now.AddMilliseconds(wartezeit)
                                strAnswer = ""
                                Do
                                    Application.DoEvents()
                                    strAnswer = SerialDiag.Read_String_from_Port(6S)
                                Loop Until (Now > DoneNext) Or (strAnswer <> "")

                                ' Replies longer than one character carry DI state as well as the
                                ' acknowledge.
                                If strAnswer.Length > 1 Then Akt_DI_Felder(DecString2HexString(strAnswer))            '--> Zeilen umbrüche anpassen und ins DI platzieren
                                '
                                If Mid(strAnswer, 1S, 1S) = CStr(ChrW(TA_Ack)) Or _
                                    Mid(strAnswer, 2S, 1S) = CStr(ChrW(TA_Ack)) Then
                                    Me.StatusBar_main.Panels(0).Text() = "Ok"
                                    Me.StatusBar_main.Panels(2).Text = "Online"
                                Else
                                    Me.StatusBar_main.Panels(0).Text() = "Not Ok"
                                    Me.StatusBar_main.Panels(2).Text = "Offline"
                                    ' Without an acknowledge a single ETX is written and read once
                                    ' more before the next packet. The unacknowledged packet is
                                    ' not sent again.
                                    SerialDiag.Write2Port(CStr(ETX))
                                    strAnswer = SerialDiag.Read_String_from_Port(6S)
                                End If
                            Next
                        Case 1
                            ' Modbus: a text whose second character is the
                            ' preset-multiple-registers function code is a complete frame, such as
                            ' one from Create_PMR, and is sent unchanged instead of being split.
                            If Mid(Sendetext, 2S, 1S) = Chr(modbus_cmd_preset_multiple_registers) Then

                                SerialDiag.Write2Port(Sendetext)
                                '##########################
                                wartezeit = CInt(200 + 35 / ComPort_Set_typ.ioSpeed * 8 * 10 * (Serieller_Wartezeitfaktor * 20))


                                ' This wait has a fixed length: 200 ms plus the time for 35
                                ' characters, about 258 ms at 9600 baud.
                                DoneNext = Now.AddMilliseconds(wartezeit)
                                Do
                                    Application.DoEvents()
                                Loop Until Now > DoneNext
                                strAnswer = SerialDiag.Read_String_from_Port(20S)
                                ' After the frame, register 0 is read once, and that reply updates
                                ' the DI display.
                                ModBus_anfrage = Create_Read_ModBus_Register(0, 1)
                                SerialDiag.Write2Port(ModBus_anfrage)
                                DoneNext = Now.AddMilliseconds(wartezeit)
                                Do
                                    Application.DoEvents()
                                Loop Until Now > DoneNext
                                '###################################################################
                                strAnswer = SerialDiag.Read_String_from_Port(20S)
                                'Wenn 1 Zeichen dann wars ein Ack oder Nack
                                If strAnswer.Length > 1 Then Akt_DI_Felder(DecString2HexString(strAnswer))            '--> Zeilen umbrüche anpassen und ins DI platzieren
                                strAnswer = DecString2HexString(strAnswer)

                            Else
                                ' Text data is preceded by a Create_PMR frame for page 0. The wait
                                ' after it is twice the per-packet wait, which at 9600 baud is 20
                                ' / 9600 * 16000, about 33 ms, so 66 ms.
                                SerialDiag.Write2Port(Create_PMR("", 0S, False))
                                wartezeit = CInt(20 / ComPort_Set_typ.ioSpeed * 8 * 10 * (Serieller_Wartezeitfaktor * 20))
                                DoneNext = Now.AddMilliseconds(wartezeit * 2)
                                Do
                                    Application.DoEvents()
                                Loop Until Now > DoneNext

                                Paketzähler = 1
                                MaxPaketzähler = 1

                                ' The text is cut into 33-character packets, and each is wrapped
                                ' by GetModBusStr just before writing.
                                Blinder_Packetteiler(Sendetext, ModBus_Packetgroesse)

                                ' -1 means no event count has been fetched yet, so with the extra
                                ' check enabled the first pass fetches a starting value.
                                ModBus_paketz1 = -1
                                For iLoop = 1 To MaxPaketzähler Step 1

                                    If (ModBus_paketz1 = -1) And (Zusaetzicher_Modbus_CommEvent_Check) Then
                                        ModBus_paketz1 = CommEvCounterholen(SerialDiag, wartezeit, -1)
                                    End If
                                    ModBus_anfrage = GetModBusStr(RS232_Paket(iLoop))
                                    SerialDiag.Write2Port(ModBus_anfrage)

                                    DoneNext = Now.AddMilliseconds(wartezeit)
                                    strAnswer = ""
                                    Do
                                        Application.DoEvents()
                                        strAnswer = SerialDiag.Read_String_from_Port(20S)
                                    Loop Until Now > DoneNext Or strAnswer <> ""

                                    'Auf ack Prüfen
                                    strAnswer = DecString2HexString(strAnswer)

                                    ' A packet is acknowledged when the reply starts with the
                                    ' slave address in hex followed by "10".
                                    If Mid(strAnswer, 1S, 4S) = DecString2HexString(CStr(Chr(Global_BusAdresse))) & "10" Then
                                        If Zusaetzicher_Modbus_CommEvent_Check Then
                                            ModBus_paketz2 = CommEvCounterholen(SerialDiag, wartezeit, ModBus_paketz1)
                                        Else

                                            ' Without the extra check the fixed values 1 and 2
                                            ' make every acknowledged packet pass the increment
                                            ' test below.
                                            ModBus_paketz2 = 2
                                            ModBus_paketz1 = 1

                                        End If
                                        ' With the check, a packet counts as received only when
                                        ' the slave's event counter rose by exactly one. Otherwise
                                        ' iLoop is decreased and the same packet is sent again.
                                        If ModBus_paketz2 = ModBus_paketz1 + 1 Then
                                            Me.StatusBar_main.Panels(0).Text() = "Ok"
                                            Me.StatusBar_main.Panels(2).Text = "Online"
                                            ModBusCounter = 0
                                        Else
                                            ' Decreasing the loop variable makes the For repeat
                                            ' the current packet.
                                            iLoop -= 1S
                                            inc(ModBusCounter) 'Counter für Seriellen Fehler
                                        End If
                                        ModBus_paketz1 = ModBus_paketz2
                                    Else
                                        Me.StatusBar_main.Panels(0).Text() = "Not Ok"
                                        Me.StatusBar_main.Panels(2).Text = "Offline"
                                        iLoop -= 1S
                                        inc(ModBusCounter)
                                    End If
                                    ' More than three failures in a row end the transfer and
                                    ' uncheck CB_online. A success resets the count.
                                    If ModBusCounter > 3 Then
                                        CB_online.Checked = False ' Timer Disablen
                                        Exit For
                                    End If
                                    If MaxPaketzähler > 1 Then Me.StatusBar_main.Panels(0).Text = FormatPercent(iLoop / MaxPaketzähler, 0)
                                Next
                            End If
                            'Modbus final
                        Case 2

                    End Select

                    SerialDiag.ClosePort()
                    Me.StatusBar_main.Panels(1).Text = "Serial Idle"
                    ' Str puts a leading space before positive numbers, so three packets return "
                    ' 3". UploadPages2TA125 reads the count back with Val.
                    Send_Text2TA125 = Str(MaxPaketzähler)
                End If
                ModbusLaeuft = False
            End If
        End If
    End Function


    ''' <summary>
    ''' Sends a fetch-comm-event-counter request on the port the caller has opened and keeps open.
    ''' It returns the slave's 16-bit event count, -2 for a reply whose second byte is Chr(139), or
    ''' -1 when no matching reply arrives within wartezeit.
    ''' </summary>
    Public Function CommEvCounterholen(ByRef SerialDiag As SBasisDiag, ByVal wartezeit As Integer, ByVal Modbus_paketz1 As Integer) As Integer
        Dim antwort As String
        Dim DoneNext As DateTime
        Dim paketz2 As Integer
        SerialDiag.Write2Port(Create_fetch_comm_event_counter)
        'Auf Antwort warten
        DoneNext = Now.AddMilliseconds(wartezeit)

        antwort = "  "

        ' Polls until the wait ends or the second reply byte is the fetch-comm-event-counter
        ' function code.
        Do
            antwort = SerialDiag.Read_String_from_Port(20S)
            Application.DoEvents()
        Loop Until (Now > DoneNext) Or (Mid(antwort, 2S, 1S) = Chr(modbus_cmd_fetch_comm_event_counter))
        Select Case Mid(antwort, 2S, 1S)
            Case Chr(modbus_cmd_fetch_comm_event_counter)
                ' The count is big-endian in reply bytes 5 and 6. Example: bytes 1 and 2 give 256
                ' * 1 + 2 = 258.
                paketz2 = 256 * Asc(Mid(antwort, 5S, 1S)) + Asc(Mid(antwort, 6S, 1S))
                Return paketz2
            Case Chr(139)
                Return -2  'Rück-gabe: Disconnect Slave
            Case Else
                Return -1  'Keine Antwort
        End Select
    End Function

End Class
