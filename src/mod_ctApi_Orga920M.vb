''' <summary>
''' Reads patient insurance cards through a card terminal reached over the CT-API functions of an
''' external DLL, after finding the terminal's COM port number with a WMI query over serial ports.
''' Read_VK_Orga920M opens the terminal and checks its status signature, then loops: it requests a
''' card, and on status 9000 it parses a tag-delimited text record into named fields, on 9001 it
''' reads compressed data files from the card and writes them to disk, and on 6200 it shows and
''' later closes a prompt form. All steps share module-level buffers, counters and flags (command,
''' response, lenr, i, FlgLoop, FlgMsg, FlgEsc), so each CT_data call overwrites the previous
''' response and the order of calls matters. Each successful card advances RccCounter, which numbers
''' the saved files, and every path after CT_init ends at the RErr label, where the terminal is
''' closed.
''' </summary>
Module mod_ctApi_Orga920M
    Private Declare Function CT_init Lib "CTORG32.dll" (ByVal ctn As Int32, ByVal pn As Int32) As Byte
    Private Declare Function CT_data Lib "CTORG32.dll" (ByVal ctn As Int32, ByRef dad As Byte, ByRef sad As Byte, ByVal lenc As Int32, ByRef command As Byte, ByRef lenr As Int32, ByRef response As Byte) As Byte
    Private Declare Function CT_close Lib "CTORG32.dll" (ByVal ctn As Int32) As Byte

    Const MAXBUF As Int32 = 32000
    ''' <summary>
    ''' Terminal number passed to every CT_init, CT_data and CT_close call; it identifies the
    ''' session that CT_init opens.
    ''' </summary>
    Private ctn As Int32 = 1
    ''' <summary>
    ''' Port number for CT_init; Read_VK_Orga920M overwrites it with the COM number found by WMI, or
    ''' -1 when none matches.
    ''' </summary>
    Private pn As Int32 = 7

    Dim ret As Int32 = 0
    ''' <summary>
    ''' Destination and source addresses for CT_data; they are passed ByRef, so they are set again
    ''' before every call.
    ''' </summary>
    Private dad As Integer = 1
    Private sad As Integer = 2
    ''' <summary>
    ''' In/out length for CT_data: it is set to MAXBUF as the buffer capacity before each call, and
    ''' it holds the count of bytes received afterwards.
    ''' </summary>
    Private lenr As Integer = 0

    ''' <summary>
    ''' Command buffer of 21 bytes; only the first lenc bytes given to CT_data are sent, so stale
    ''' bytes beyond that count from earlier commands are not sent.
    ''' </summary>
    Dim command(20) As Byte
    ''' <summary>
    ''' Response buffer of MAXBUF + 1 bytes; every CT_data call writes into it from index 0, and the
    ''' last two received bytes are the status word.
    ''' </summary>
    Dim response(MAXBUF) As Byte

    Dim StrTmp As String = ""
    Private i As Integer = 0
    Private j As Integer = 0
    Private k As Integer = 0

    Private CtStr As String = ""
    Private StrPos As Integer = 0
    Private rs_Name As String = ""
    ''' <summary>
    ''' Byte lengths of the compressed data, taken from the card's length headers; lenZip_PD is also
    ''' reused as a scratch value when the VD and GVD parts are written.
    ''' </summary>
    Private lenZip_PD As Long = 0
    Private lenZip_VD As Long = 0
    Private lenZip_GVD As Long = 0

    Dim Selector As String = ""
    Dim RccCounter As Integer = 0

    Private Returncode As String = ""

    Private Doc As New System.Xml.XmlDocument

    Private Str_Strasse As String = ""

    Private TheBytes() As Byte
    ''' <summary>
    ''' Holds the payload of the second read, after its 8-byte offset header, so that the VD and GVD
    ''' parts can be cut out of it.
    ''' </summary>
    Private TheBytesTempBuffer() As Int32

    Private Flg As String = ""

    Private FlgLoop As Boolean = False
    Private FlgMsg As Boolean = False
    Private FlgEsc As Boolean = False

    Private tTime As Double = 0

    Private db As ADODB.Connection
    Private Sql As String
    Private Rs As ADODB.Recordset

    ''' <summary>
    ''' Holds terminal status values; in the shown code only Current_record_count is set, and it
    ''' sizes the progress bar.
    ''' </summary>
    Private Structure eHealth_Status '' @Note jeweils Datenlänge = 1 ausser eHealth_Status.OS_Firmware_Ver = 20

        Dim Card_terminal_manufacturer As String
        Dim Card_terminal_typ As String
        Dim Card_terminal_software_version As String
        Dim Card_Terminal_OS_Firmware_Ver As String
        Dim Current_battery_level_in_percent As Integer
        Dim Current_record_count As Integer
        Dim Current_authentication_state As Integer
        Dim Current_authentication_counter As Integer
        Dim Current_device_date_long As DateTime
        Dim Data_transfer_interval As Integer
        Dim Data_transfer_card_type As Integer
        Dim Data_Format As Integer
        Dim TOE_State As Integer

    End Structure

    Dim eHealth_Sta As eHealth_Status

    Function Read_VK_Orga920M() As Boolean

        VK_Status.TerminalName = "Orga 920 M USB"
        Dim colItems As Management.ManagementObjectCollection

        Dim objItem As Management.ManagementObject
        Dim objSearcher As Management.ManagementObjectSearcher

        Dim QueryStr As String = "Select * from Win32_SerialPort"

        ' The Get method Invokes the WMI call,
        ' which populates the collection.
        objSearcher = New Management.ManagementObjectSearcher(QueryStr)
        ' -1 marks "no port found" for the check after the search.
        pn = -1
        colItems = objSearcher.Get()
        For Each objItem In colItems
            Dim objProperty As Management.PropertyData
            For Each objProperty In objItem.Properties
                Try
                    If objProperty.Name.ToString = "Name" Then
                        ' Matches by substring of the port's display name, so any port whose Name
                        ' contains the text qualifies.
                        If InStr(objProperty.Value.ToString, "ORGA 900 USB") Then
                            Dim T As String = objProperty.Value.ToString
                            ' Takes the number between the last "COM" and the closing bracket, e.g.
                            ' a name ending in "(COM12)" gives 12. If several devices match, the
                            ' last one wins. A failed CInt or a Nothing value is swallowed by the
                            ' Try, leaving pn unchanged.
                            pn = CInt(T.Substring(T.LastIndexOf("COM") + 3).TrimEnd(")"c))
                        End If
                    End If
                Catch ex As Exception

                End Try
            Next
        Next

        ' Reached when no serial port name contained the searched text, or when every match failed
        ' to convert.
        If pn = -1 Then
            VK_Status.mMeldung = "Kein Terminal " & VK_Status.TerminalName & " gefunden." & vbCr
            MsgBox(VK_Status.mMeldung, MsgBoxStyle.Exclamation, "Achtung")
            Exit Function
        End If

        ' Opens the CT-API session on the found port; ret is the DLL's status byte, which is 0 on
        ' success.
        ret = CT_init(ctn, pn)


        ' CT-API error codes are negative but come back as an unsigned Byte, so 246 is -10 (246 -
        ' 256), the transmission error, which is reported here as a terminal that is absent or
        ' switched off.
        If ret = 246 Then
            VK_Status.mMeldung = "Kein Terminal " & VK_Status.TerminalName & " gefunden." & vbCr & "Prüfen Sie ob das Gerät eingeschaltet ist!"
            MsgBox(VK_Status.mMeldung, MsgBoxStyle.Exclamation, "Achtung")
            Exit Function
        End If

        If ret <> 0 Then
            GoTo RcError
        End If

        ' Clears the prompt state so that the first 6200 status starts at case "000".
        FlgMsg = False
        FlgLoop = False
        FlgEsc = False

        ' The outer loop reads one card per pass and has no exit condition of its own: it ends
        ' only through GoTo RErr or GoTo RcError.
        Do
            '' Status sperren
            StatusBar.Visible = True

            '' Cr2 löschen
            CrDelete()

            '' eHealth-Status lesen
            '' Status auslesen und prüfen

            dad = 1 '' card terminal
            sad = 2 '' host program
            lenr = MAXBUF
            ' CLA 20 addresses CT-BCS terminal commands; INS 13 asks the terminal for status data,
            ' and the response is matched against a fixed identification string below.
            command(0) = &H20 '' CLA
            command(1) = &H13 '' INS
            command(2) = &H0  '' P1
            command(3) = &H46 '' P2
            command(4) = 0    '' Pc

            ret = CT_data(ctn, dad, sad, 5, command(0), lenr, response(0))
            If ret <> 0 Then
                GoTo RcError
            End If

            StrTmp = ""
            ' Builds a character string from the response bytes, one Chr per byte, so that InStr
            ' can look for the identification text.
            For i = 0 To lenr
                StrTmp = StrTmp & Chr(response(i))
            Next
            ' Only sets the message text; the read continues whether or not the signature is
            ' found.
            If InStr(StrTmp, "F" & Chr(22) & "DEORGMCT9 V 3.0EGK 900") Then
                '' Gerät O.K.
                VK_Status.mMeldung = VK_Status.TerminalName & " ist OK"
            Else
                VK_Status.mMeldung = VK_Status.TerminalName & " ist nicht OK"
            End If

            '' Anzahl der aktuell gespeicherten Versichertenkartensätze erfragen (9000 bis 20)
            eHealth_Sta.Current_record_count = 2

            '' Ausgabeoption einstellen
            dad = 1 '' card terminal
            sad = 2 '' host program
            lenr = MAXBUF
            command(0) = &H20   '' CLA
            ' INS 11 is the CT-BCS terminal reset; its response is not examined beyond ret.
            command(1) = &H11 '' INS
            command(2) = 0    '' P1
            command(3) = 0    '' P2
            command(3) = &H0    '' P2

            ret = CT_data(ctn, dad, sad, 5, command(0), lenr, response(0))
            If ret <> 0 Then
                GoTo RcError
            End If
            ' Inner loop: requests a card and handles the result; it repeats only while FlgLoop is
            ' True, which holds while no card is inserted and the prompt is up.
            Do

                '' Oberfläche aktivieren
                dad = 1 '' card terminal
                sad = 2 '' host program
                lenr = MAXBUF
                command(0) = &H20   '' CLA
                ' INS 12 requests a card; the status word at the end of the response decides which
                ' branch below runs.
                command(1) = &H12 '' INS
                command(2) = &H1  '' P1
                command(3) = &H0    '' P2
                command(4) = &H1    '' Lc
                command(5) = &H1    '' Data

                ret = CT_data(ctn, dad, sad, 6, command(0), lenr, response(0))

                If ret <> 0 Then
                    GoTo RcError
                End If

                ' The two status bytes form one number shown in hex; for example, bytes 90 01 give
                ' 36865, shown as "9001". Hex drops leading zeros, which matters only if the first
                ' status byte is below 10 hex.
                Selector = Hex(response(lenr - 2) * 256 + response(lenr - 1))
                '' die beiden vorletzten Bytes enthalten den Versicherungskartenstatus
                '' 9000 oder 9001 = OK
                Select Case Selector
                    ' The card answered with 9000: its data is read as a tag-delimited text record
                    ' and stored field by field through SetRecordKVK.
                    Case "9000" '' OK KVK
                        FlgMsg = True
                        VK_Status.Flg_KVK_EGK = "KVK"
                        DataStr = ""
                        FlgLoop = False

                        '' Oberfläche setzen
                        dad = 0   '' card terminal
                        sad = 2   '' host program
                        lenr = MAXBUF
                        command(0) = &H0   '' CLA
                        ' INS A4 with P1 4 selects an application by the 6-byte identifier in the
                        ' data bytes.
                        command(1) = &HA4  '' INS
                        command(2) = 4    '' P1
                        command(3) = 0    '' P2
                        command(4) = 6    '' Lc
                        command(5) = &HD2 '' Data
                        command(6) = &H76 '' Data
                        command(7) = &H0  '' Data
                        command(8) = &H0  '' Data
                        command(9) = &H1  '' Data
                        command(10) = &H1  '' Data

                        ret = CT_data(ctn, dad, sad, 11, command(0), lenr, response(0))

                        If ret <> 0 Then
                            GoTo RcError
                        End If

                        ' Kontext für Datei VSD_Versichertenstammdaten setzen
                        dad = 0   '' card terminal
                        sad = 2   '' host program
                        lenr = MAXBUF
                        command(0) = 0 '' CLA
                        ' INS B0 reads binary data from the selected file; a length byte of 0
                        ' asks, under ISO 7816-4, for up to 256 bytes, and lenr then holds their
                        ' count plus the status word.
                        command(1) = &HB0 '' INS
                        command(2) = 0 '' P1
                        command(3) = 0 '' P2
                        command(4) = 0 '' Lc


                        ret = CT_data(ctn, dad, sad, 5, command(0), lenr, response(0))

                        If ret <> 0 Then
                            GoTo RcError
                        End If

                        '' Lesen der Daten aus Datei (max. 256 Datenbyte)
                        Dim StartPos As Integer = 0

                        ' Parsing walks i through response: a byte above 127 is a tag, the next
                        ' byte is skipped, and the following bytes up to the next tag are the
                        ' field text. For example, 80 03 41 42 43 81 gives rs_Name "80" and CtStr
                        ' "ABC".
                        i = 0
                        Do
                            StartPos = i
                            For i = StartPos To lenr - 1
                                rs_Name = Right("0" & Hex(response(i)), 2)
                                ' Stops at the first tag byte; rs_Name ends as the two-digit hex
                                ' form of the byte where the scan stopped.
                                If response(i) > 127 Then Exit For
                            Next i

                            ' Tag 8E ends the record, so no field is stored for it.
                            If rs_Name = "8E" Then Exit Do '' Datei zu Ende

                            CtStr = ""

                            ' Skips the tag and the byte after it; that byte does not bound the
                            ' field, because the next tag byte does.
                            StartPos = i + 2

                            For i = StartPos To lenr - 1

                                If response(i) > 127 Then
                                    Exit For
                                End If
                                ' Bytes are remapped in place to the German letters listed, so the
                                ' text gets Ä, ö, ß and the other listed letters instead of the
                                ' bracket characters.
                                Select Case response(i)
                                    Case &H5B        '' [    -   Ae
                                        response(i) = &HC4      '' Ä
                                    Case &H7B        '' {    -   ae
                                        response(i) = &HE4      '' ä
                                    Case &H5C        '' |    -   Oe
                                        response(i) = &HD6      '' Ö
                                    Case &H7C        '' |    -   oe
                                        response(i) = &HF6      '' ö
                                    Case &H5D        '' ]    -   Ue
                                        response(i) = &HDC      '' Ü
                                    Case &H7D        '' }    -   ue
                                        response(i) = &HFC      '' ü
                                    Case &H7E        '' ~    -   ss
                                        response(i) = &HDF      '' ß
                                End Select

                                CtStr = CtStr & Chr(response(i))

                            Next i
                            '' Feldinhalt in XML - zu Rec
                            '' XML-Tag = Rs_Name
                            '' Inhalt = CtStr
                            SetRecordKVK(rs_Name, CtStr)
                        Loop While StartPos < lenr - 10

                        ' After the loop, finds the next tag and stores the decimal value of the
                        ' byte two places after it as the final field; for example, a byte 05
                        ' becomes "5".
                        StartPos = i
                        For i = StartPos To lenr - 1
                            rs_Name = Right("0" & Hex(response(i)), 2)
                            If response(i) > 127 Then
                                Exit For
                            End If
                        Next i

                        CtStr = CStr(response(i + 2))
                        '' Foto xml-setzen
                        SetRecordKVK(rs_Name, CtStr)

                        ' Save_VKRcc stores the finished record for this card before the loop asks
                        ' for the next one.
                        Save_VKRcc()


                    ' The card answered with 9001: its data files are read and written to disk
                    ' under m_Data.VKPath with gzip-style names, numbered by RccCounter.
                    Case "9001" '' OK EGK
                        FlgMsg = True
                        FlgLoop = False
                        '' Oberfläche setzen
                        dad = 0   '' card terminal
                        sad = 2   '' host program
                        lenr = MAXBUF
                        command(0) = &H0   '' CLA
                        command(1) = &HA4  '' INS
                        command(2) = 4    '' P1
                        command(3) = &HC    '' P2
                        command(4) = 6    '' Lc
                        command(5) = &HD2 '' Data
                        command(6) = &H76 '' Data
                        command(7) = &H0  '' Data
                        command(8) = &H0  '' Data
                        command(9) = &H1  '' Data
                        command(10) = &H2  '' Data

                        ret = CT_data(ctn, dad, sad, 11, command(0), lenr, response(0))

                        If ret <> 0 Then
                            GoTo RcError
                        End If
                        '' prüfen, ob Bestätigung 0x9000 vorhanden ist
                        If Right("0" & Hex(response(0)), 2) & Right("0" & Hex(response(1)), 2) = "9000" Then
                        Else
                            VK_Status.mMeldung = "Fehlerhafte oder falsche Karte im Terminal " & VK_Status.TerminalName & vbCr & "gefunden. Entfernen Sie die Karte!"
                            MsgBox(VK_Status.mMeldung, MsgBoxStyle.Critical, "Achtung")
                            GoTo RErr
                        End If

                        ''  Kontext PD aktivieren
                        dad = 0   '' card terminal
                        sad = 2   '' host program
                        lenr = MAXBUF
                        command(0) = &H0   '' CLA
                        command(1) = &HB0   '' INS
                        ' P1 with its top bit set (8C, 81, 82) reads by short file identifier
                        ' under ISO 7816-4, and the low bits give the file number.
                        command(2) = &H8C    '' P1
                        command(3) = &H0    '' P2
                        command(4) = 0    '' Lc
                        command(5) = &H0    '' Data
                        command(6) = &H0    '' Data

                        ret = CT_data(ctn, dad, sad, 7, command(0), lenr, response(0))

                        If ret <> 0 Then
                            GoTo RcError
                        End If

                        ' Earlier XML for the three files is removed before new data for this card
                        ' is written.
                        DeleteXML("EF_GVD")
                        DeleteXML("EF_PD")
                        DeleteXML("EF_VD")

                        VK_Status.Flg_KVK_EGK = "eGK"

                        ''Datei EF.PD auslesen - Teil 1
                        '' Kommando: Header und Datenlänge
                        dad = 0 '' card terminal
                        sad = 2 '' host program
                        lenr = MAXBUF
                        command(0) = &H0 '' CLA
                        command(1) = &HB0 '' INS
                        command(2) = &H81 '' P1
                        command(3) = 0 '' P2
                        command(4) = 0 '' Lc
                        command(5) = 0 '' Data
                        command(6) = 0

                        ret = CT_data(ctn, dad, sad, 7, command(0), lenr, response(0))

                        If ret <> 0 Then
                            GoTo RcError
                        End If

                        '' Länge der ZIP-Datei PD
                        lenZip_PD = (response(1) + (response(0) * 256)) - 1
                        ' The first two bytes give the payload length big-endian, and lenZip_PD is
                        ' that length minus 1. For 01 2C the length is 300, so lenZip_PD is 299,
                        ' and the read must have returned at least 302 bytes, or else the card is
                        ' rejected.
                        If lenZip_PD + 2 > lenr - 1 Then
                            VK_Status.mMeldung = "Fehlerhafte oder falsche Karte im Terminal " & VK_Status.TerminalName & vbCr & "gefunden. Entfernen Sie die Karte!"
                            MsgBox(VK_Status.mMeldung, MsgBoxStyle.Critical, "Achtung")
                            GoTo RErr
                        End If
                        ReDim TheByte(lenZip_PD + 2)
                        i = 0
                        k = 0
                        ' Copies the bytes after the 2-byte header, from response(2) onward, into
                        ' TheByte starting at index 0; i simply follows j.
                        For j = 0 To lenZip_PD + 2
                            If j > 1 Then
                                TheByte(j - 2) = response(i)
                            End If
                            i = i + 1
                        Next

                        '' Filename = comAmb, EgkArrayCounter, EF_PD.xml.gz
                        SaveFile(m_Data.VKPath, RccCounter.ToString, "EF_PD.xml.gz")

                        ''Datei EF.PD auslesen - Teil 2
                        '' Kommando: Datenlänge und Daten
                        dad = 0 '' card terminal
                        sad = 2 '' host program
                        lenr = MAXBUF
                        command(0) = &H0 '' CLA
                        command(1) = &HB0 '' INS
                        command(2) = &H82 '' P1
                        command(3) = 0 '' P2
                        command(4) = 0 '' Lc
                        command(5) = 0 '' Data
                        command(6) = 0

                        ret = CT_data(ctn, dad, sad, 7, command(0), lenr, response(0))

                        If ret <> 0 Then
                            GoTo RcError
                        End If


                        ' A reply of under 3 bytes means the file is empty; nothing is saved, and
                        ' Save_VKRcc is not called for this card.
                        If lenr < 3 Then
                            '' erstes Element mit < 3 byte bedeutet dass die Datei leer ist z.B. GVD
                            lenZip_PD = 0
                            lenZip_VD = 0
                            lenZip_GVD = 0
                        Else
                            ' The reply starts with four big-endian 16-bit offsets in bytes 0-7.
                            ' When the third and fourth are both FFFF, only one part exists, so VD
                            ' takes the whole length and GVD is 0.
                            If (response(7) = 255) And (response(6) = 255) And (response(5) = 255) And (response(4) = 255) Then
                                '' nur PD
                                lenZip_PD = (response(3) + (response(2) * 256)) - (response(1) + (response(0) * 256))
                                lenZip_VD = lenZip_PD
                                lenZip_GVD = 0
                            Else
                                ' With offsets 8, 264, 265 and 336: PD = 336 - 8 = 328, VD = 264 -
                                ' 8 = 256, and GVD = 336 - 265 = 71.
                                lenZip_PD = (response(7) + (response(6) * 256)) - (response(1) + (response(0) * 256))
                                lenZip_VD = (response(3) + (response(2) * 256)) - (response(1) + (response(0) * 256))
                                lenZip_GVD = (response(7) + (response(6) * 256)) - (response(5) + (response(4) * 256))

                            End If
                            ' Rejects negative lengths, a payload longer than the bytes received,
                            ' and parts that would not fit inside it; with the example above, the
                            ' read must have at least 337 bytes.
                            If lenZip_PD < 0 Or lenZip_VD < 0 Or lenZip_GVD < 0 Or lenZip_PD + 8 > lenr - 1 Or lenZip_VD > lenZip_PD + 8 Or (lenZip_GVD > 0 And lenZip_VD + 1 + lenZip_GVD > lenZip_PD + 8) Then
                                VK_Status.mMeldung = "Fehlerhafte oder falsche Karte im Terminal " & VK_Status.TerminalName & vbCr & "gefunden. Entfernen Sie die Karte!"
                                MsgBox(VK_Status.mMeldung, MsgBoxStyle.Critical, "Achtung")
                                GoTo RErr
                            End If
                            ReDim TheBytesTempBuffer(lenZip_PD + 8)
                            i = 0
                            k = 0
                            ' Copies everything after the 8-byte offset header, so
                            ' TheBytesTempBuffer(0) is response(8).
                            For j = 0 To lenZip_PD + 8
                                If j > 7 Then
                                    TheBytesTempBuffer(j - 8) = response(i)
                                End If
                                i = i + 1
                            Next

                            ' lenZip_PD is reused as the "part present" test for each part in
                            ' turn.
                            lenZip_PD = lenZip_VD

                            If lenZip_PD > 0 Then
                                ' TheByte gets elements 0 to lenZip_VD of the buffer; in the
                                ' example that is 257 bytes, response(8) to response(264).
                                ReDim TheByte(lenZip_VD)
                                For i = 0 To lenZip_VD
                                    TheByte(i) = TheBytesTempBuffer(i)
                                Next i
                                ' Filename = comAmb, EgkArrayCounter, EF_VD.xml.gz
                                SaveFile(m_Data.VKPath, RccCounter.ToString, "EF_VD.xml.gz")
                            End If

                            lenZip_PD = lenZip_GVD
                            If lenZip_PD > 0 Then
                                ReDim TheByte(lenZip_GVD)
                                For i = 0 To lenZip_GVD
                                    ' The GVD part starts right after the VD part, at lenZip_VD +
                                    ' 1; in the example that is buffer elements 257 to 328, i.e.
                                    ' response(265) to response(336).
                                    TheByte(i) = TheBytesTempBuffer(i + lenZip_VD + 1)
                                Next
                                ' Filename = comAmb, EgkArrayCounter, EF_GVD.xml.gz
                                SaveFile(m_Data.VKPath, RccCounter.ToString, "EF_GVD.xml.gz")
                            End If
                            Save_VKRcc()

                        End If

                    ' No card is in the slot: the three flags record where the prompt cycle
                    ' stands, and each pass through this case moves it on.
                    Case "6200" '' Keine Karte am CT

                        '' Flg: Bit 2 = FlgEsc , Bit 1 = FlgMsg, Bit 0 = FlgLoop
                        '' für Select..Case Sprünge
                        Flg = Math.Abs(CInt(FlgLoop)) & Math.Abs(CInt(FlgMsg)) & Math.Abs(CInt(FlgEsc))
                        ' Flg is three digits in the order FlgLoop, FlgMsg, FlgEsc; CInt(True) is
                        ' -1, so Math.Abs turns each flag into 1 or 0. For example, only FlgLoop
                        ' True gives "100".
                        Select Case Flg
                            Case "000"
                                ' On the first pass without a card, this shows the prompt and sets
                                ' FlgLoop so that the inner loop asks again.
                                OpenForm("frm_MsgKarteEinstecken", "Bitte eine Versichertenkarte ins Terminal" & vbCr & VK_Status.TerminalName & " einstecken, oder " & vbCr & " den Vorgang mit der ESC-Taste abbrechen!")
                                FlgLoop = True
                                Application.DoEvents()
                            Case "100" '' Nur Msg
                                tTime = Microsoft.VisualBasic.Timer
                                ' While the prompt is up, a hidden prompt form clears all flags,
                                ' which ends the inner loop after this pass.
                                If Not IsNothing(obj_frm_MsgKarteEinstecken) Then
                                    If obj_frm_MsgKarteEinstecken.Visible = False Then
                                        frm_MsgKarteEinsteckenClose()
                                        FlgMsg = False
                                        FlgLoop = False
                                        FlgEsc = False
                                    End If
                                End If
                                ' Waits half a second while still handling window messages, which
                                ' spaces out the card requests.
                                Do
                                    ' Timer starts again from 0 at midnight.
                                    If Microsoft.VisualBasic.Timer - tTime >= 0.5 Or Microsoft.VisualBasic.Timer < tTime Then Exit Do
                                    Application.DoEvents() '' Nachrichten-Loop

                                Loop
                            Case "010" '' nur Loop
                                ' These cases close the prompt and clear all flags, so FlgLoop is
                                ' False and the inner loop ends; with Selector 6200, the outer
                                ' loop then goes to RErr.
                                frm_MsgKarteEinsteckenClose()
                                FlgMsg = False
                                FlgLoop = False
                                FlgEsc = False
                            Case "011"  '' Esc und Loop Error
                                frm_MsgKarteEinsteckenClose()
                                FlgMsg = False
                                FlgLoop = False
                                FlgEsc = False
                            Case Else '' Esc und 1 Keine Karte am CardTerminal lesebereit

                                frm_MsgKarteEinsteckenClose()
                                FlgMsg = False
                                FlgLoop = False
                                FlgEsc = False


                        End Select
                    Case "6201" '' Card currently activated
                        FlgLoop = False
                    Case "6401" '' Command canceled by user
                        FlgLoop = False
                    Case Else
                        FlgLoop = False
                End Select
                Application.DoEvents() '' Nachrichten-Loop

                ' After a successful read, FlgMsg is True and the other two flags are False, which
                ' gives "010" for the check below.
                Flg = Math.Abs(CInt(FlgLoop)) & Math.Abs(CInt(FlgMsg)) & Math.Abs(CInt(FlgEsc))

                Select Case Selector
                    Case "9000", "9001"
                        Select Case Flg
                            Case "010"
                                ' An empty insured ID after a read shows a hint for 4 seconds,
                                ' then ends the session at RErr instead of reading further cards.
                                If cr.Ver_Versicherten_ID = "" Then
                                    OpenForm("frm_MsgKarteEinstecken", "Entnehmen Sie bitte eventuell die eingesteckte" & vbCr & "Versichertenkarte, geben Sie dann Ihre PIN am " & vbCr & VK_Status.TerminalName & " ein und versuchen Sie die" & vbCr & "Abfrage erneut!")
                                    FlgLoop = True
                                    Application.DoEvents()
                                    tTime = Microsoft.VisualBasic.Timer
                                    Do
                                        If Microsoft.VisualBasic.Timer - tTime >= 4 Or Microsoft.VisualBasic.Timer < tTime Then Exit Do
                                        Application.DoEvents() '' Nachrichten-Loop
                                    Loop
                                    frm_MsgKarteEinsteckenClose()
                                    FlgMsg = True
                                    FlgLoop = False
                                    FlgEsc = True
                                    GoTo RErr
                                End If
                        End Select
                End Select
            Loop While FlgLoop = True

            ' Only a successful read keeps the outer loop going; any other final status ends the
            ' session.
            Select Case Selector
                Case "9000", "9001"
                    '' Rückstellen der Oberfläche auf MF, DF, EF.GDO
                    dad = 0 '' card terminal
                    sad = 2 '' host program
                    lenr = MAXBUF
                    command(0) = &H0 '' CLA
                    ' Resets the card's file selection before the card is ejected by the next
                    ' command.
                    command(1) = &HE '' INS
                    command(2) = &H0 '' P1
                    command(3) = &H0 '' P2
                    ret = CT_data(ctn, dad, sad, 4, command(0), lenr, response(0))

                    If ret <> 0 Then
                        GoTo RcError
                    End If

                    '' Ausgabeoption einstellen
                    dad = 0 '' card terminal
                    sad = 2 '' host program
                    lenr = MAXBUF
                    command(0) = &H20 '' CLA
                    ' INS 15 is the CT-BCS eject command, which frees the slot for the next card.
                    command(1) = &H15 '' INS
                    command(2) = &H1 '' P1
                    command(3) = &H0 '' P2
                    command(4) = &H1
                    command(5) = &H1

                    ret = CT_data(ctn, dad, sad, 6, command(0), lenr, response(0))


                    If ret <> 0 Then
                        GoTo RcError
                    End If

                    ' Current_record_count is set to 2 earlier in the loop, so the progress bar is
                    ' sized once, while its Value is still 1, to a maximum of 9, and then steps
                    ' once per card.
                    If eHealth_Sta.Current_record_count > 1 Then
                        '' Progressbar:
                        With StatusBar
                            '' 7 Besonderheit instradard-clases
                            If .Value = 1 Then
                                .Maximum = eHealth_Sta.Current_record_count + 7
                                If .Maximum > 1 Then
                                    .Visible = True
                                End If
                            End If
                        End With
                        StatusBar.PerformStep()
                    End If

                    ' RccCounter numbers the files and records of the next card, and VK.XMLCounter
                    ' receives the same count.
                    RccCounter += 1
                    VK.XMLCounter = RccCounter
                    ' At least one card was read.
                    Read_VK_Orga920M = True

                Case Else '' andere Status
                    GoTo RErr
            End Select
        Loop

' Every path after CT_init ends here, so the CT-API session is closed on success, on cancel and
' after an error message.
RErr: '' alle Umläufe beendet
        StatusBar.Visible = False
        ret = CT_close(ctn)
        If BeepFlg Then Beep()
        Exit Function

RcError: '' ausserhalb von Schlearge etc. Fehler oder Abbruch
        ' ret holds an unsigned status byte; subtracting 256 recovers the CT-API's negative code.
        ' For example, 255 becomes -1 and 128 becomes -128.
        Select Case ret - 256 '' eigentlich 65 536 aber wert 0 bis 255 möglich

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
                ' Codes not listed are shown as their numeric value.
                Returncode = ret - 256
        End Select

        Returncode = "unbekannter Fehler am " & VK_Status.TerminalName & vbCr & Returncode

        MsgBox(Returncode, MsgBoxStyle.Critical, "Achtung")
        ' ret is cleared before the jump; RErr then closes the session and overwrites ret with the
        ' result of CT_close.
        ret = 0
        GoTo RErr

    End Function
    ''' <summary>
    ''' Shows Txt in a Windows Script Host popup that closes by itself after t seconds.
    ''' </summary>
    Private Sub MsgBoxWait(ByVal Txt As String, ByVal t As Integer)

        CreateObject("WScript.Shell").Popup(Txt, t, "")
    End Sub
    ''' <summary>
    ''' Closes every MDI child with the prompt form's name, walking backwards so that closing one
    ''' does not shift the indices still to visit.
    ''' </summary>
    Private Sub frm_MsgKarteEinsteckenClose()

        If Not IsNothing(obj_MainMDI) Then
            With obj_MainMDI
                Dim Pos As Integer
                For Pos = .MdiChildren.Length - 1 To 0 Step -1
                    If .MdiChildren(Pos).Name = "WinAppEGK.frm_MsgKarteEinstecken_0" Then
                        .MdiChildren(Pos).Close()
                    End If
                Next
            End With
        End If
        ' Sets FlgEsc; the callers in Read_VK_Orga920M clear it again right after the call.
        obj_frm_MsgKarteEinstecken = Nothing
        FlgEsc = True
        Exit Sub
    End Sub
End Module
