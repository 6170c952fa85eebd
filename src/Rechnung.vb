' Creates an invoice for the current patient and opens it in Excel. Xls_Start inserts a row into
' tbl_Rechnung and reads back its key. It turns that key into a five-digit invoice number and a
' file path, then opens a new workbook from the template. SetKopfdaten fills the header cells of
' the first sheet from tbl_VK. The BeforeClose handler takes over saving only when the Excel
' version equals 90. The module-level fields carry the Excel version, invoice number and file path
' from Xls_Start into that handler.
Imports Microsoft.Office.interop
Module Rechnung

    Private objExcel As Excel.Application
    Private WithEvents objWorkbook As Excel.Workbook
    Private ExcelVersion As String
    Private ReNr As String
    Private Rech As String
    Sub Xls_Start()
        Dim cn As New ADODB.Connection

        Dim proc As Process
        Dim procs() As Process
        Dim rs As ADODB.Recordset
        Dim sConn As String
        Dim FileName As String
        Dim sVersion As String

        sConn = Provider & "Data Source=" & m_Data.FrmParMDB & ";Jet OLEDB:Database Password=" & Kennwort & ";"
        cn.Open(sConn)

        rs = New ADODB.Recordset
        rs.ActiveConnection = cn
        ' The client cursor gives a usable RecordCount.
        rs.CursorLocation = ADODB.CursorLocationEnum.adUseClient
        rs.CursorType = ADODB.CursorTypeEnum.adOpenKeyset
        rs.LockType = ADODB.LockTypeEnum.adLockOptimistic


        rs.Source = "SELECT * FROM tbl_Rechnung "
        rs.Open()

        With rs
            .AddNew()

            .Fields("IDVK").Value = Pat.IDVK
            .Fields("ComputerName").Value = ComputerName()
            .Fields("UserName").Value = NetworkUserID()
            .Fields("TS").Value = Now

            .Update()

            ' The key generated for the new row is read back after Update and becomes
            ' Pat.IDRechnung, on which the invoice number and file name depend.
            Pat.IDRechnung = CLng(.Fields("IDRechnung").Value)

        End With
        rs.Close()
        cn.Close()
        rs = Nothing
        cn = Nothing

        ' Pads with zeros and keeps the last five characters: ID 42 gives "000042", then "00042".
        ' An ID of 123456 gives "23456".
        ReNr = "0000" & Pat.IDRechnung.ToString
        ReNr = ReNr.Substring(ReNr.Length - 5, 5)
        Rech = m_Data.RechnungPath & Trim(Pat.Per_Nachname) & "_" & Trim(Pat.Per_Vorname) & "_" & ReNr & ".XLS"

        ' The tbl_Rechnung row is already written here, so leaving through the Catch keeps the
        ' record without any workbook.
        Try
            objExcel = New Excel.Application
            sVersion = objExcel.Version.ToString
            ExcelVersion = CStr(CInt(sVersion))

        Catch ex As Exception
            MsgBox("Keine gültige Excel-Version installiert", MsgBoxStyle.Exclamation, "Hinweis")
            Exit Sub
        End Try
        ' Only a version value of at least 120 turns the ".XLS" path into ".XLSX".
        If CDbl(ExcelVersion) >= 120 Then
            Rech = Rech & "X"
        End If


        With objExcel
            objWorkbook = .Workbooks.Add(m_Data.VorlagenXLS)
            .Visible = True
        End With

        SetKopfdaten(objWorkbook, Pat.IDVK)
        ' For version 90 the number is written but the file is not saved here; saving then happens
        ' in objWorkbook_BeforeClose through SaveCopyAs.
        Select Case ExcelVersion
            Case 90
                With objWorkbook
                    .Sheets(1).Range("I2").Value = ReNr
                End With
            Case Else
                With objWorkbook
                    .Sheets(1).Range("I2").Value = ReNr
                    .SaveAs(Rech)
                End With
        End Select

        ' Brings the new workbook's window to the front. An Excel window titled "Rechnung1" is
        ' preferred for each process. Otherwise a title containing the file name up to its first
        ' dot counts as a match. The loop stops at the first match.
        procs = Process.GetProcesses()

        For Each proc In procs
            If proc.Id <> 0 Then
                If InStr(proc.MainWindowTitle, "Microsoft Excel") Then
                    If InStr(proc.MainWindowTitle, "Microsoft Excel - Rechnung1") Then
                        AppActivate(proc.MainWindowTitle)
                        Exit For
                    End If
                    ' Takes the part after the last backslash, which is the file name without its
                    ' folder.
                    FileName = Rech.Split("\")(Rech.Split("\").Length - 1)
                    If InStr(proc.MainWindowTitle, FileName.Split(".")(0)) Then
                        AppActivate(proc.MainWindowTitle)
                        Exit For
                    End If

                End If
            End If
        Next


    End Sub
    ''' <summary>
    ''' Takes the workbook late-bound and writes the patient, insurer and insurance data of one
    ''' tbl_VK row into fixed cells of sheet 1. If no row matches IDVK, nothing is written.
    ''' </summary>
    Sub SetKopfdaten(ByVal obj As Object, ByVal IDVK As Long)
        Dim cn As New ADODB.Connection
        Dim rs As ADODB.Recordset
        Dim sConn As String

        sConn = Provider & "Data Source=" & m_Data.FrmParMDB & ";Jet OLEDB:Database Password=" & Kennwort & ";"
        cn.Open(sConn)

        rs = New ADODB.Recordset
        rs.ActiveConnection = cn
        rs.CursorLocation = ADODB.CursorLocationEnum.adUseClient
        rs.CursorType = ADODB.CursorTypeEnum.adOpenKeyset
        rs.LockType = ADODB.LockTypeEnum.adLockOptimistic

        ' IDVK is a Long, so only its digits enter the SQL text.
        rs.Source = "SELECT * FROM tbl_VK WHERE tbl_VK.IDVK=" & CStr(IDVK) & "; "
        rs.Open()
        With rs
            If .RecordCount > 0 Then
                With obj.Sheets(1)
                    .Range("C8").Value = Trim(rs.Fields("Kos_Name").Value.ToString)
                    .Range("I8").Value = Format(Now, "dd.MM.yyyy")                         'Bearbeitungsdatum
                    'Name
                    .Range("C9").Value = Trim(rs.Fields("Per_Titel").Value.ToString & " " &
                                               rs.Fields("Per_Vorname").Value.ToString & " " &
                                               rs.Fields("Per_Nachname").Value.ToString) & " "
                    ' An empty birth date leaves its cell empty.
                    If rs.Fields("Per_Geburtsdatum").Value.ToString <> "" Then .Range("F9").Value = Format(CDate(rs.Fields("Per_Geburtsdatum").Value.ToString), "dd.MM.yy")
                    .Range("C10").Value = Trim(rs.Fields("Str_Strasse").Value.ToString & " " & rs.Fields("Str_Hausnummer").Value.ToString)
                    .Range("C11").Value = Trim(rs.Fields("Str_Postleitzahl").Value.ToString) & " " & Trim(rs.Fields("Str_Ort").Value.ToString)

                    .Range("C12").Value = Trim(rs.Fields("Kos_Kostentraegerkennung").Value.ToString)
                    .Range("D12").Value = Trim(rs.Fields("Ver_Versicherten_ID").Value.ToString)
                    ' The three status fields are joined without separators.
                    .Range("E12").Value = Trim(rs.Fields("Zus_Versichertenart").Value.ToString & rs.Fields("Zus_Versichertenstatus_RSA").Value.ToString & rs.Fields("Zus_Versichertenstatus_Ergänzung").Value.ToString)

                End With
            End If
        End With
        rs.Close()
        cn.Close()
        rs = Nothing
        cn = Nothing
    End Sub
    ''' <summary>
    ''' Acts only when ExcelVersion equals 90. Setting Saved to True keeps Excel from asking on its
    ''' own, so the question below decides the outcome. With No, the workbook closes unsaved.
    ''' </summary>
    Private Sub objWorkbook_BeforeClose(ByRef Cancel As Boolean) Handles objWorkbook.BeforeClose
        Dim mbox As String
        Select Case ExcelVersion
            Case 90
                With objWorkbook
                    .Saved = True
                    mbox = MsgBox("Soll die Rechnung gespeichert werden?", MsgBoxStyle.YesNoCancel, "").ToString
                    Select Case mbox
                        Case MsgBoxResult.Cancel.ToString
                            ' Cancel does not set the Cancel argument. It runs Xls_Start again,
                            ' which inserts another invoice row and opens a new workbook.
                            Call Xls_Start()
                            Exit Sub
                        Case MsgBoxResult.Yes.ToString
                            .SaveCopyAs(Rech)
                    End Select
                End With
        End Select
    End Sub
End Module
