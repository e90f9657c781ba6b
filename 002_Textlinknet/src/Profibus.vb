''' <summary>
''' Builds framed serial telegrams for a slave address and reads handshake bits back out of received
''' messages. Most builders follow one pattern: the payload starts with the slave address plus
''' &amp;H80 and then &amp;H81. The header is the h marker around two copies of the payload length.
''' After the payload come a one-byte sum from QuersummeAusZeichenfolge and the end character.
''' ProfibusSendText and Make_New_TA125_Handshake use module-level flags that flip on every call, so
''' the bits and order characters sent depend on how many calls came before.
''' </summary>
Module Profibus
    Const PB_INT_Telegram_Anf As Char = Chr(1 * 16 + 0)
    Const PB_INT_Telegram_Code As Char = "I"

    Const PB_MES_Ende As Char = Chr(22)

    Const PB_Master_Adr As Char = Chr(1)

    Const PB_Diagnose_Kopf As Char = "h"
    Const PB_Diagnose_Code As String = "]<>"
    Const PB_Parametrier_Code As String = "}=>"
    Const PB_Konfigurier_Code As String = "]>>"
    Const PB_AbschlussDiag_Code As String = "}<>"

    Const Datenaustausch_Kopf As String = PB_Diagnose_Kopf & "%%" & PB_Diagnose_Kopf

    Function MakeInitTelegramm(ByVal SlaveAdr As Short) As String
        Dim Tlg As String
        Dim BCC As Short
        ' The sum is kept below 256 so Chr gets a valid value; for example, SlaveAdr 5 gives
        ' 5+1+73 = 79.
        BCC = Val(SlaveAdr + 1 + 73) Mod 256
        Tlg = PB_INT_Telegram_Anf & Chr(SlaveAdr) & PB_Master_Adr & PB_INT_Telegram_Code & Chr(BCC) & PB_MES_Ende

        MakeInitTelegramm = Tlg
    End Function

    Function MakeInitTelegrammAntwort(ByVal SlaveAdr As Short) As String
        Dim Tlg As String
        Dim BCC As Short
        ' There is no Mod 256 here, so the check byte only stays valid while SlaveAdr is at most
        ' 254.
        BCC = SlaveAdr + 1 + &H0
        Tlg = PB_INT_Telegram_Anf & PB_Master_Adr & Chr(SlaveAdr) & Chr(0) & Chr(BCC) & PB_MES_Ende

        MakeInitTelegrammAntwort = Tlg
    End Function

    Function makeDiagnoseAnforderung(ByVal SlaveAdr As Short) As String
        Dim Tlg, DiagCode, Head As String

        DiagCode = Chr(SlaveAdr + &H80) & Chr(&H81) & PB_Diagnose_Code
        ' The payload length appears twice; here it is 5 (two address bytes plus three code
        ' characters).
        Head = PB_Diagnose_Kopf & Chr(DiagCode.Length) & Chr(DiagCode.Length) & PB_Diagnose_Kopf
        ' The sum covers only the payload, not the header.
        Tlg = Head & DiagCode & QuersummeAusZeichenfolge(DiagCode) & PB_MES_Ende

        makeDiagnoseAnforderung = Tlg
    End Function

    Function makeSlaveParametrieren(ByVal SlaveAdr As Short) As String
        Dim Tlg, ParaCode, Head As String

        ParaCode = Chr(SlaveAdr + &H80) & Chr(&H81) & PB_Parametrier_Code

        ParaCode = ParaCode & Chr(8 * 16 + 0)   'Synchronmodus ein
        ParaCode = ParaCode & Chr(&HA) & Chr(1) 'interne Watchdoge ein, Adressmodus ein
        ParaCode = ParaCode & Chr(&HB)          'Watchdogzeit = 2sec + fest eingestellte Adresse = bei Wechsel Botschaft ändern!
        ParaCode = ParaCode & Chr(1 * 16 + 0) & Chr(3)   'Laenge der zyklischen Botschaft
        ParaCode = ParaCode & Chr(0)            'diese Botschaft wird übertragen, Botschaft Pageweiterwahl

        ' The payload is 12 characters: 5 for address and code, then 7 parameter bytes.
        Head = PB_Diagnose_Kopf & Chr(ParaCode.Length) & Chr(ParaCode.Length) & PB_Diagnose_Kopf
        Tlg = Head & ParaCode & QuersummeAusZeichenfolge(ParaCode) & PB_MES_Ende

        makeSlaveParametrieren = Tlg
    End Function

    Function makeSlaveKonfigurieren(ByVal SlaveAdr As Short) As String
        Dim Tlg, KonfigCode, Head As String

        KonfigCode = Chr(SlaveAdr + &H80) & Chr(&H81) & PB_Konfigurier_Code

        ' Chr(2*64+0*16) is Chr(128); the three configuration bytes bring the payload to 8
        ' characters.
        KonfigCode = KonfigCode & Chr(2 * 64 + 0 * 16)
        KonfigCode = KonfigCode & Chr(2 * 16 + 1)
        KonfigCode = KonfigCode & Chr(5 * 16 + 1)

        Head = PB_Diagnose_Kopf & Chr(KonfigCode.Length) & Chr(KonfigCode.Length) & PB_Diagnose_Kopf
        Tlg = Head & KonfigCode & QuersummeAusZeichenfolge(KonfigCode) & PB_MES_Ende

        makeSlaveKonfigurieren = Tlg
    End Function

    Function makeAbschlussDiagnoseAnforderung(ByVal SlaveAdr As Short) As String
        Dim Tlg, DiagCode, Head As String

        DiagCode = Chr(SlaveAdr + &H80) & Chr(&H81) & PB_AbschlussDiag_Code
        Head = PB_Diagnose_Kopf & Chr(DiagCode.Length) & Chr(DiagCode.Length) & PB_Diagnose_Kopf
        Tlg = Head & DiagCode & QuersummeAusZeichenfolge(DiagCode) & PB_MES_Ende

        makeAbschlussDiagnoseAnforderung = Tlg
    End Function

    Function Make_New_TA125_Handshake(ByVal Text As String, ByVal PageNr As Byte, ByVal Set_DA As Boolean) As String
        Dim OutTxt As String
        Dim HsB As Byte()
        ReDim HsB(0)

        ' A page number above zero builds a page handshake, and zero sends the handshake byte
        ' followed by the caller's text.
        If PageNr > 0 Then
            HsB(0) = 2

            If Set_DA Then HsB(0) = 10

            GetBit_New()

            ' The flag flips twice here, so it ends where it started, and the +1 is added only
            ' when it was True on entry.
            If GetBit_New() Then HsB(0) += 1

            'Handshaketelegramm zusammenbauen
            OutTxt = System.Text.Encoding.Default.GetString(HsB)

            OutTxt += Chr(PageNr)

            ' The eight codes come from TL_Mainform.ActualPage, not from PageNr, so both must name
            ' the same page for the telegram to match.
            For i As Integer = 1 To 8
                OutTxt += TL_Mainform.TLVariable(i, TL_Mainform.ActualPage).Code
            Next
            Return OutTxt
        Else
            HsB(0) = 0
            ' Only one flip happens in this branch, so the +129 follows the flag's new state and
            ' alternates on each call.
            If GetBit_New() Then HsB(0) += 129
            OutTxt = System.Text.Encoding.Default.GetString(HsB)
            Return OutTxt + Text
        End If
    End Function

    Function ProfibusSendText(ByVal SlaveAdr As Short, ByVal Ausg As String) As String
        Dim Tlg As String

        ' With input of at most 34 characters, the body is 37 characters long; longer input is not
        ' cut.
        Ausg = Chr(SlaveAdr) & PB_Master_Adr & GetNext_Order() & StringAuf34ZeichenErweitern(Ausg)
        Tlg = Datenaustausch_Kopf & Ausg & QuersummeAusZeichenfolge(Ausg) & PB_MES_Ende

        ProfibusSendText = Tlg
    End Function

    Dim Trans_hs_new As Boolean
    ''' <summary>
    ''' Shared by every caller; the flag starts False, so the first call returns True.
    ''' </summary>
    Function GetBit_New() As Boolean
        Trans_hs_new = Not Trans_hs_new
        GetBit_New = Trans_hs_new
    End Function

    Dim ord_Order As Boolean
    Function GetNext_Order() As String
        ord_Order = Not ord_Order
        ' Alternates across all calls and all slaves; the first call gives "]".
        If ord_Order Then GetNext_Order = "]" Else GetNext_Order = "}"
    End Function

    Function Get_Trans_hs_new(ByVal MessageStr As String) As Integer
        ' Eight characters are needed to reach the eighth one; shorter messages return -1.
        If MessageStr.Length > 7 Then
            Dim ZeichenTemp As Long
            ZeichenTemp = Asc(Mid(MessageStr, 8, 1))
            ' Only bit 0 of the eighth character is kept, so the result is 0 or 1.
            ZeichenTemp = ZeichenTemp And 1
            Get_Trans_hs_new = ZeichenTemp
        Else
            Get_Trans_hs_new = -1
        End If
    End Function

    Function Get_Trans_hs_Ack(ByVal MessageStr As String) As Integer
        If MessageStr.Length > 7 Then
            Dim ZeichenTemp As Long
            ZeichenTemp = Asc(Mid(MessageStr, 8, 1))
            ' Bit 7 of the same character is the acknowledge bit, returned as 1 or 0.
            ZeichenTemp = ZeichenTemp And &H80
            If ZeichenTemp = &H80 Then Get_Trans_hs_Ack = &H1 Else Get_Trans_hs_Ack = &H0
        Else
            Get_Trans_hs_Ack = -1
        End If
    End Function

    Function StringAuf34ZeichenErweitern(ByVal EinStr As String) As String
        While EinStr.Length < 34
            EinStr += Chr(0)
        End While
        StringAuf34ZeichenErweitern = EinStr
    End Function

    ''' <summary>
    ''' Adds the Asc values of all characters, modulo 256; an empty string gives Chr(0).
    ''' </summary>
    Function QuersummeAusZeichenfolge(ByVal CodeFolge As String) As Char
        Dim Zaehler As Integer
        Dim Quersumme As Integer
        Quersumme = 0
        For Zaehler = 1 To CodeFolge.Length
            Quersumme += Asc(Mid(CodeFolge, Zaehler, 1))
        Next Zaehler
        Quersumme = Quersumme Mod 256

        QuersummeAusZeichenfolge = Chr(Quersumme)

    End Function


End Module
