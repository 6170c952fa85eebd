Imports ADODB
Module mod_ctApi_SDIO11

    '   Terminal Infos
    ' =================
    ' E-commerce-Feature
    ' ==================
    ' Paket Version : V 1.1
    '                 V 1.2.0
    ' Mifare Support : nicht vorhanden
    'Min.OS Version : 5.10.xx
    ' ==================

    Dim db As Connection
    Dim Sql As String
    Dim Rs As Recordset

    ''' <summary>
    ''' CT_init opens terminal ctn on port pn, CT_data sends one command and returns one response,
    ''' and CT_close releases the terminal. Each returns a status byte, which this code treats as
    ''' success only when it is 0.
    ''' </summary>
    Private Declare Function CT_init Lib "CTPCSC31.dll" (ByVal ctn As Short, ByVal pn As Short) As Byte
    Private Declare Function CT_data Lib "CTPCSC31.dll" (ByVal ctn As Short, ByRef dad As Short, ByRef sad As Short, ByVal lenc As Integer, ByRef command As Byte, ByRef lenr As Integer, ByRef response As Byte) As Byte
    Private Declare Function CT_close Lib "CTPCSC31.dll" (ByVal ctn As Short) As Byte

    ''' <summary>
    ''' These are fixed values given to CT_init, and the same ctn is used for every later CT_data
    ''' and CT_close call.
    ''' </summary>
    Dim ctn As Integer = 1
    Dim pn As Integer = 2
    Dim ret As Integer = 0
    ''' <summary>
    ''' Both are passed ByRef to CT_data, so the code sets them again before every call. Commands
    ''' that start with &amp;H20 use dad 1, and the &amp;HA4 and &amp;HB0 card commands use dad 0.
    ''' </summary>
    Dim dad As Integer = 1
    Dim sad As Integer = 2
    ''' <summary>
    ''' This is set to MAXBUF before each CT_data call, and afterwards the code reads it as the
    ''' number of response bytes received.
    ''' </summary>
    Dim lenr As Integer = 0
    Const MAXBUF As Integer = 32000
    ''' <summary>
    ''' Holds the longest command sent here, which is 11 bytes.
    ''' </summary>
    Dim command(0 To 20) As Byte
    ''' <summary>
    ''' This one buffer is shared by all calls, and each CT_data call overwrites it from index 0.
    ''' </summary>
    Dim response(0 To MAXBUF) As Byte
    Dim StrTmp As String = ""

    ''' <summary>
    ''' During file reads, i indexes response within the current 256-byte chunk, j counts bytes of
    ''' the whole file, and k counts the extra chunks already fetched.
    ''' </summary>
    Dim i As Integer = 0
    Dim j As Integer = 0
    Dim k As Integer = 0

    Dim CtStr As String = ""
    Dim StrPos As Integer = 0
    Dim rs_Name As String = ""

    ''' <summary>
    ''' These are byte lengths taken from the card headers, and lenZip_PD is later reused as the
    ''' size tested before each save.
    ''' </summary>
    Dim lenZip_PD As Long = 0
    Dim lenZip_VD As Long = 0
    Dim lenZip_GVD As Long = 0

    Dim Selector As Integer = 0
    Dim RccCounter As Integer = 0

    Dim Returncode As String = ""

    Dim Doc As New Xml.XmlDocument

    Dim Str_Strasse As String = ""

    Private TheBytes As Byte()
    ''' <summary>
    ''' Holds the VD and GVD data read in one pass, so that both can be cut out of it by offset.
    ''' </summary>
    Private TheBytesTempBuffer As Int32()

    '******************************************************************************
    ' Function    : Read_VK_SDIO11
    ' Description : Es wurde zuerst VIP Core Kernel Application V4.14.xx vom 10.12.2007 
    ' mit T=0 auf den SDIO11 VIP geladen.
    '******************************************************************************
    Public Function Read_VK_SDIO11() As Boolean

        VK_Status.TerminalName = "SDIO 11"

        CrDelete()

        ' 246 is -10 as a signed byte, which CtFehler would report as an unrecoverable
        ' transmission error. Any other non-zero result goes straight to CtFehler.
        ret = CT_init(ctn, pn)
        If ret = 246 Then ' Terminal nicht vorhanden
            VK_Status.mMeldung = "Kein Terminal " & VK_Status.TerminalName & " gefunden." & vbCr & "Prüfen Sie ob das Gerät eingeschaltet ist!"
            MsgBox(VK_Status.mMeldung, vbExclamation, "Achtung")
        ElseIf ret = 0 Then
            '  Prüfen. ob Karte vorhanden
            dad = 1
            sad = 2
            lenr = MAXBUF
            command(0) = &H20
            command(1) = &H12
            command(2) = 1
            command(3) = 1
            command(4) = 0
            ret = CT_data(ctn, dad, sad, 5, command(0), lenr, response(0))
            If ret <> 0 Then GoTo CtFehler

            ' Each status byte becomes two hex digits, so &H62 and &H00 give "6200". The message
            ' is shown, but execution still continues.
            If Right("0" & Hex(response(0)), 2) & Right("0" & Hex(response(1)), 2) = "6200" Then
                MsgBox("im Teminal " & VK_Status.TerminalName & " ist keine Karte eingelegt!", vbExclamation, "Achtung")
            End If

            dad = 1
            sad = 2
            lenr = MAXBUF
            command(0) = &H20
            command(1) = &H11
            command(2) = 0
            command(3) = 0
            ' command(4) still holds 0 from the previous command, so the five bytes sent end in 0.
            command(3) = 0
            ret = CT_data(ctn, dad, sad, 5, command(0), lenr, response(0))
            If ret <> 0 Then GoTo CtFehler

            Selector = CInt(Right("0" & Hex(response(0)), 2) & Right("0" & Hex(response(1)), 2))
            dad = 1
            sad = 2
            lenr = MAXBUF
            command(0) = &H20
            command(1) = &H13
            command(2) = 0
            command(3) = &H46
            command(4) = 0
            ' This return value is not checked. Bytes 4 through lenr-3 are read as characters and
            ' compared with a fixed string.
            ret = CT_data(ctn, dad, sad, 5, command(0), lenr, response(0))
            StrTmp = ""
            For i = 4 To lenr - 3
                StrTmp = StrTmp & Chr(response(i))
            Next
            If StrTmp <> "SCMSDI01F7.36" Then       ' 5.10.13-1 NICHT OK
                VK_Status.mMeldung = VK_Status.TerminalName & " ist OK"
            End If

            dad = 1
            sad = 2
            lenr = MAXBUF
            command(0) = &H20
            command(1) = &H12
            command(2) = 1
            command(3) = 0
            command(4) = 1
            command(5) = 1
            ' The status of this six-byte command selects the branch. Bytes &H90 &H01 become
            ' "9001", which CInt turns into 9001 for the eGK path, and 9000 takes the KVK path.
            ' Any other value skips both and goes on to Save_VKRcc.
            ret = CT_data(ctn, dad, sad, 6, command(0), lenr, response(0))
            If ret <> 0 Then GoTo CtFehler

            Selector = CInt(Right("0" & Hex(response(0)), 2) & Right("0" & Hex(response(1)), 2))
            Select Case Selector
                Case 9000  ' Karte gefunden
                    dad = 0
                    sad = 2
                    lenr = MAXBUF
                    command(0) = &H0 ' CLA  ' Class
                    command(1) = &HA4 'INS ' Instruction
                    command(2) = &H4 ' P1: Select
                    command(3) = &H0 ' P2
                    command(4) = &H6 ' L
                    command(5) = &HD2
                    command(6) = &H76
                    command(7) = &H0
                    command(8) = &H0
                    command(9) = &H1
                    command(10) = &H1
                    ' Selects the application using the six identifier bytes in command(5) to
                    ' command(10), and a failed transfer aborts through CtFehler.
                    ret = CT_data(ctn, dad, sad, 11, command(0), lenr, response(0))
                    If ret <> 0 Then GoTo CtFehler

                    dad = 0
                    sad = 2
                    lenr = MAXBUF
                    command(0) = 0     'CLA  ' Class
                    command(1) = &HB0  'INS ' Instruction
                    command(2) = 0     'P1: Select
                    command(3) = 0     'P2
                    command(4) = 0     'Le
                    ' A single read is made, and the whole KVK record is parsed from this one
                    ' response.
                    ret = CT_data(ctn, dad, sad, 5, command(0), lenr, response(0))
                    If ret <> 0 Then GoTo CtFehler

                    ' More than two bytes means data came back as well as the status. The response
                    ' is parsed as fields: a byte above 127 starts a field, and its two-digit hex
                    ' form becomes the field name.
                    If lenr > 2 Then
                        VK_Status.Flg_KVK_EGK = "KVK"
                        i = 0
                        DataStr = ""
                        Do
                            StrPos = i
                            For i = StrPos To lenr - 1
                                rs_Name = Right("0" & Hex(response(i)), 2)
                                If response(i) > 127 Then
                                    Exit For
                                End If
                            Next

                            CtStr = ""
                            ' Skips the tag and the byte after it, then reads text until the next
                            ' byte above 127. For example, &H80 &H03 "ABC" &H81 gives the name
                            ' "80" and the value "ABC". If no tag was found, i equals lenr, so no
                            ' text is read and the loop ends.
                            StrPos = i + 2
                            For i = StrPos To lenr - 1
                                If response(i) > 127 Then
                                    Exit For
                                End If

                                ' Seven punctuation codes (91–93 and 123–126) are replaced by
                                ' fixed codes from 196 to 252 before Chr converts the byte.
                                Select Case response(i)
                                    Case 91
                                        response(i) = 196
                                    Case 123
                                        response(i) = 228
                                    Case 92
                                        response(i) = 214
                                    Case 124
                                        response(i) = 246
                                    Case 93
                                        response(i) = 220
                                    Case 125
                                        response(i) = 252
                                    Case 126
                                        response(i) = 223
                                End Select
                                CtStr &= Chr(response(i))
                            Next
                            SetRecordKVK(rs_Name, CtStr)
                        Loop While StrPos < lenr - 10

                        ' The final field is handled differently: its value is the single byte two
                        ' places after the tag, written as decimal text, so &H05 gives "5". The
                        ' loop above stops once StrPos gets within 10 bytes of lenr.
                        StrPos = i
                        For i = StrPos To lenr - 1
                            rs_Name = Right("0" & Hex(response(i)), 2)
                            If response(i) > 127 Then
                                Exit For
                            End If
                        Next
                        CtStr = CStr(response(i + 2))

                        SetRecordKVK(rs_Name, CtStr)
                    End If

                Case 9001  ' EGK gefunden
                    DeleteXML("EF_GVD")
                    DeleteXML("EF_PD")
                    DeleteXML("EF_VD")
                    VK_Status.Flg_KVK_EGK = "eGK"
                    dad = 0
                    sad = 2
                    lenr = MAXBUF
                    command(0) = 0 ' CLA  ' Class
                    command(1) = &HA4 'INS ' Instruction
                    command(2) = 4 ' P1: Select
                    command(3) = &HC ' P2
                    command(4) = 6 ' L
                    command(5) = &HD2
                    command(6) = &H76
                    command(7) = 0
                    command(8) = 0
                    command(9) = 1
                    command(10) = 2
                    ' This select uses the same identifier bytes as the KVK select except that the
                    ' last one is 2, and it uses P2 &HC. Only status 9000 lets reading continue.
                    ret = CT_data(ctn, dad, sad, 11, command(0), lenr, response(0))
                    If ret <> 0 Then GoTo CtFehler

                    'Return-Code checken.
                    If Right("0" & Hex(response(0)), 2) & Right("0" & Hex(response(1)), 2) = "9000" Then
                        'sw= SELECT SUCCESSFUL
                        '              h91:00: OK Ablauf fortsetzen.
                        'sw= File not found (wenn itan<>9001)
                        'h6A:82: ohne eGK: PIN/TAN Initialisierung durchführen und TAN eingeben
                        'sw= File not found (wenn itan=9001)
                        'h6A:82: ohne eGK: Abbruch: Verarbeitung hier beendet.
                        'sw= siehe Kommandointerpreter-Fehlerbehandlung
                    Else
                        VK_Status.mMeldung = "Fehlerhafte oder falsche Karte im Terminal " & VK_Status.TerminalName & vbCr & "gefunden. Entfernen Sie die Karte!"
                        MsgBox(VK_Status.mMeldung, vbCritical, "Achtung")
                        ' Jumping to Errorhandler skips the assignment of the result, so the
                        ' function returns False, but the terminal is still closed.
                        GoTo Errorhandler
                    End If

                    '***** PID einlesen '
                    dad = 0
                    sad = 2
                    lenr = MAXBUF
                    command(0) = 0     'CLA  ' Class
                    command(1) = &HB0  'INS ' Instruction
                    command(2) = &H81  ' P1: Select
                    command(3) = 0     'P2
                    command(4) = 0     'Le
                    ret = CT_data(ctn, dad, sad, 5, command(0), lenr, response(0))
                    If ret <> 0 Then GoTo CtFehler
                    ' The first two bytes form a big-endian length. For example, &H01 &H2C gives
                    ' 300, so lenZip_PD becomes 299 and TheByte gets an upper bound of 301.
                    lenZip_PD = response(1) + (response(0) * 256) - 1
                    ReDim TheByte(lenZip_PD + 2)
                    i = 0
                    k = 0
                    ' Each response is consumed 256 bytes at a time. Whenever j reaches a multiple
                    ' of 256, the next chunk is fetched with P1 = 1 + k and i restarts at 0. Since
                    ' j 0 and 1 are the length prefix, file byte j lands in TheByte(j - 2).
                    For j = 0 To lenZip_PD + 2
                        If j Mod 256 = 0 Then
                            If j > 0 Then
                                dad = 0
                                sad = 2
                                lenr = MAXBUF
                                command(0) = 0     'CLA  ' Class
                                command(1) = &HB0  'INS ' Instruction
                                command(2) = 1 + k  ' P1: Select
                                command(3) = 0     'P2
                                command(4) = 0     'Le
                                ret = CT_data(ctn, dad, sad, 5, command(0), lenr, response(0))
                                If ret <> 0 Then GoTo CtFehler
                                k += 1
                                i = 0
                            End If
                        End If
                        If j > 1 Then
                            TheByte(j - 2) = response(i)
                        End If
                        i += 1
                    Next

                    ' No buffer is passed, and TheByte has just been filled with the PD data.
                    SaveFile(m_Data.VKPath, RccCounter.ToString, "EF_PD.xml.gz")

                    '***** Versichertendaten einlesen Verify VD '
                    dad = 0
                    sad = 2
                    lenr = MAXBUF
                    command(0) = 0     'CLA  ' Class
                    command(1) = &HB0  'INS ' Instruction
                    command(2) = &H82  ' P1: Select
                    command(3) = 0     'P2
                    command(4) = 0     'Le
                    ret = CT_data(ctn, dad, sad, 5, command(0), lenr, response(0))
                    If ret <> 0 Then GoTo CtFehler

                    ' A response of two bytes or fewer carries no header, so all lengths are
                    ' zeroed and the function returns False.
                    If lenr < 3 Then
                        lenZip_PD = 0
                        lenZip_VD = 0
                        lenZip_GVD = 0
                        GoTo Errorhandler
                    Else
                        ' The header holds four big-endian 16-bit offsets, and an all-&HFF second
                        ' pair means there is no GVD. For example, 00 08 01 08 01 10 02 10 gives
                        ' offsets 8, 264, 272 and 528, so PD is 520, VD is 256 and GVD is 256.
                        If response(7) = 255 And response(6) = 255 And response(5) = 255 And response(4) = 255 Then
                            lenZip_PD = response(3) + (response(2) * 256) - (response(1) + (response(0) * 256))
                            lenZip_VD = lenZip_PD
                            lenZip_GVD = 0
                        Else
                            lenZip_PD = response(7) + (response(6) * 256) - (response(1) + (response(0) * 256))
                            lenZip_VD = response(3) + (response(2) * 256) - (response(1) + (response(0) * 256))
                            lenZip_GVD = response(7) + (response(6) * 256) - (response(5) + (response(4) * 256))
                        End If

                        ' Rejects negative lengths and any layout whose copies would read past the
                        ' buffer. VD uses indices 0 to VD and GVD uses VD+1 to VD+1+GVD, and both
                        ' must fit within 0 to PD+8. The example passes, since 256 ≤ 528 and 513 ≤
                        ' 528.
                        If lenZip_PD < 0 OrElse lenZip_VD < 0 OrElse lenZip_GVD < 0 OrElse lenZip_VD > lenZip_PD + 8 OrElse (lenZip_GVD > 0 AndAlso lenZip_VD + lenZip_GVD + 1 > lenZip_PD + 8) Then
                            VK_Status.mMeldung = "Fehlerhafte oder falsche Karte im Terminal " & VK_Status.TerminalName & vbCr & "gefunden. Entfernen Sie die Karte!"
                            MsgBox(VK_Status.mMeldung, vbCritical, "Achtung")
                            GoTo Errorhandler
                        End If

                        ReDim TheBytesTempBuffer(lenZip_PD + 8)
                        i = 0
                        k = 0
                        ' Uses the same 256-byte chunking as the PD read, but the first eight
                        ' bytes are the header, so file byte j goes to TheBytesTempBuffer(j - 8).
                        For j = 0 To lenZip_PD + 8
                            If j Mod 256 = 0 Then
                                If j > 0 Then
                                    dad = 0
                                    sad = 2
                                    lenr = MAXBUF
                                    command(0) = 0     'CLA  ' Class
                                    command(1) = &HB0  'INS ' Instruction
                                    command(2) = 1 + k  ' P1: Select
                                    command(3) = 0     'P2
                                    command(4) = 0     'Le
                                    ret = CT_data(ctn, dad, sad, 5, command(0), lenr, response(0))
                                    If ret <> 0 Then GoTo CtFehler
                                    k += 1
                                    i = 0
                                End If
                            End If
                            If j > 7 Then
                                TheBytesTempBuffer(j - 8) = response(i)
                            End If

                            i += 1

                        Next
                        lenZip_PD = lenZip_VD

                        If lenZip_PD > 0 Then

                            ReDim TheByte(lenZip_VD)
                            ' VD takes buffered values 0 to lenZip_VD, which is 0 to 256 in the
                            ' example.
                            For i = 0 To lenZip_VD
                                TheByte(i) = TheBytesTempBuffer(i)
                            Next


                            SaveFile(m_Data.VKPath, RccCounter.ToString, "EF_VD.xml.gz")
                        End If

                        lenZip_PD = lenZip_GVD
                        If lenZip_PD > 0 Then

                            ReDim TheByte(lenZip_GVD)
                            For i = 0 To lenZip_GVD
                                ' GVD starts right after VD, which is index 257 in the example, so
                                ' the range checked at the header covers it.
                                TheByte(i) = TheBytesTempBuffer(i + lenZip_VD + 1)
                            Next


                            SaveFile(m_Data.VKPath, RccCounter.ToString, "EF_GVD.xml.gz")
                        End If


                    End If
            End Select

            ' This is reached after either card branch, and also when the selector matched neither
            ' 9000 nor 9001.
            Save_VKRcc()
            ' A card was read.
            Read_VK_SDIO11 = VK_Status.Flg_KVK_EGK <> ""
' Every path that reaches this label closes the terminal, including errors routed through
' CtFehler. The result stays False unless it was set just above.
Errorhandler:
            ret = CT_close(ctn)

            If BeepFlg = True Then Beep()
        Else
CtFehler:
            ' ret holds the unsigned status byte, so subtracting 256 gives back the signed code.
            ' For example, 248 gives -8, and an unlisted 200 is shown as -56.
            Select Case ret - 256
                Case -1
                    Returncode = " ungültiger Parameter oder Wert"
                Case -8
                    Returncode = " CT Fehler [falsche Karte keine eGK]"
                Case -10
                    Returncode = " nicht behebbarer Übertragungsfehle"
                Case -11
                    Returncode = " Speicherzuordnungsfehler im HTSI"
                Case -127
                    Returncode = " Funktionsabbruch durch Host / Betriebssystem"
                Case -128
                    Returncode = " HTSI-Fehler"

                Case Else
                    Returncode = ret - 256
            End Select

            Returncode = "unbekannter Fehler am" & vbCr & VK_Status.TerminalName & "    " & Returncode
            MsgBox(Returncode, vbCritical, "Achtung")
            ' ret is cleared before jumping to Errorhandler, which closes the terminal, and the
            ' function result stays False.
            ret = 0
            GoTo Errorhandler
        End If
    End Function
End Module
