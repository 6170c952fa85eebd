' Prints a Rezept form from the controls on PreViewFrm and writes a log of the printer setup to
' Printer.log. PrintRezept opens log file number 1 and picks the printer: the Rezept_Printer entry
' from data/printer.ini, or else the default printer. It then logs that printer's settings and
' calls Print on PrintForm, which raises PrintForm_PrintPage. That handler places each control's
' text, or an X, at fixed millimetre slots, adds the stamp image and closes the log. Druck is a
' separate page handler on doc that draws only frames and guide lines.
#Region "Imports"
Imports System.IO
Imports Microsoft.Office.Interop
Imports System.Data.SqlClient
Imports System.Drawing.Printing
#End Region

Module mod_Rezept_Drucken

    ''' <summary>
    ''' Printer chosen by PrintRezept. As a module field it keeps its value between calls, so it is
    ''' only replaced when the default printer is found among the installed ones again.
    ''' </summary>
    Private m_StdDrucker As String
    ''' <summary>
    ''' Only its PrinterSettings are read. They give the default printer's name, used to find that
    ''' printer and to reset PrintForm after a failed print.
    ''' </summary>
    Private m_pd As New Printing.PrintDocument
    Private WithEvents PrintForm As New Printing.PrintDocument
    Private WithEvents doc As New Printing.PrintDocument

    Private m_intCurrentPage As Integer

    Sub Druck(ByVal sender As Object, ByVal e As System.Drawing.Printing.PrintPageEventArgs) Handles doc.PrintPage
        Dim g As Graphics = e.Graphics
        Dim pen1 As New Pen(Brushes.Black, 1.0F)
        Dim pen2 As New Pen(Brushes.Red, 1.0F)
        Dim r As Rectangle
        Dim rm As Rectangle
        Dim rf As RectangleF

        ' diese zwei Rechtecke sollten immer den ganzen Ausdruck umrahmen

        r = e.PageBounds
        ' Starting 10 units in and shrinking by 10 puts the right and bottom edges exactly on the
        ' page's right and bottom bounds.
        g.DrawRectangle(Pens.Blue, (r.Left + 10), (r.Top + 10), (r.Width - 10), (r.Height - 10))

        rm = e.MarginBounds
        g.DrawRectangle(pen1, rm.X, rm.Y, rm.Width, rm.Height)
        rf = g.VisibleClipBounds
        g.DrawRectangle(pen2, rf.X, rf.Y, rf.Width, rf.Height)

        ' Achsen des Koordinatensystems (Linkes-Oberes-Eck)

        g.DrawLine(pen1, -10, 150, (r.Width + 20), 150)
        ' With the line above, this draws a horizontal and a vertical line at 150 units. Each
        ' reaches 10 units before and 20 past the page, so it crosses the whole sheet.
        g.DrawLine(pen1, 150, -10, 150, (r.Height + 20))

        ' unterster Rand
        Dim rfp As RectangleF = e.PageSettings.PrintableArea
        ' With a printable Left of 5, posX is 195, and the width rfp.Width - 195 puts the right
        ' edge at x = rfp.Width. The same holds for Top and the bottom edge.
        Dim posX As Single = 200 - rfp.Left
        Dim posY As Single = 200 - rfp.Top
        g.DrawRectangle(pen1, posX, posY, rfp.Width - posX, rfp.Height - posY)

    End Sub

    ''' <summary>
    ''' Returns the text after the first '=' on the first line whose key is Rezept_Printer, cut at
    ''' any second '='. Returns an empty string when the file or the key is missing.
    ''' </summary>
    Private Function RezeptPrinterName() As String

        Dim IniPath As String = My.Application.Info.DirectoryPath & "/data/printer.ini"
        Dim f As New FileInfo(IniPath)

        Dim f_Printer As String = ""

        If f.Exists Then

            Dim f_Stream As FileStream = New FileStream(IniPath, FileMode.Open, FileAccess.Read)
            Dim f_StrmRdr As StreamReader = New StreamReader(f_Stream)

            Dim s As String = ""
            While f_StrmRdr.Peek() <> -1
                s = f_StrmRdr.ReadLine()
                If s.Split("="c)(0) = "Rezept_Printer" Then
                    f_Printer = s.Split("="c)(1).ToString
                    Exit While
                End If
            End While

            ' Closing the reader also closes f_Stream.
            f_StrmRdr.Close()

        End If

        RezeptPrinterName = f_Printer

    End Function

    Public Sub PrintRezept()

        ' Log file number 1 stays open past this method: PrintForm_PrintPage writes to it and
        ' closes it. Only the early exit and a failed print below close it here.
        FileOpen(1, m_Data.VKPath & "/Printer.log", OpenMode.Output)

        ' Druckernamen ausgeben
        PrintLine(1, "[Namen der installierten Drucker]")
        For Each strPrinter As String In PrinterSettings.InstalledPrinters
            PrintLine(1, strPrinter)
        Next

        PrintLine(1, "----------------------------------------------------------------------------------------------------------")
        PrintLine(1, "[Namen des Standarddruckers]")
        For Each strPrinter As String In PrinterSettings.InstalledPrinters
            ' Only the installed printer whose name equals the default is taken. The ini override
            ' applies only when that match is found, and it then replaces both the logged and the
            ' chosen name.
            If m_pd.PrinterSettings.PrinterName = strPrinter Then
                If "" + RezeptPrinterName() = "" Then
                Else
                    strPrinter = RezeptPrinterName()
                End If
                m_StdDrucker = strPrinter
                PrintLine(1, strPrinter)
                Exit For
            End If
        Next

        ' Reached only when no call so far has matched the default printer. The log is closed here
        ' because PrintForm_PrintPage, which would close it, does not run.
        If m_StdDrucker + "" = "" Then
            MsgBox("Kein Drucker installiert!", MsgBoxStyle.Exclamation, "Hinweis")
            FileClose(1)
            Exit Sub
        End If

        PrintLine(1, "----------------------------------------------------------------------------------------------------------")
        PrintLine(1, "[Papierformate]")
        ' These sizes come from PrintForm's current printer, which is set to m_StdDrucker only
        ' further down. On a first call they are therefore the default printer's.
        With PrintForm.PrinterSettings
            For Each psize As PaperSize In .PaperSizes
                PrintLine(1, psize.PaperName)
            Next
        End With

        ' Geänderte Parameter ausgeben
        With PrintForm
            PrintLine(1, "----------------------------------------------------------------------------------------------------------")
            PrintLine(1, "[Namen der geänderten Parameter am Standarddruckers]")
            PrintLine(1, "Copies           = " & .PrinterSettings.Copies)
            PrintLine(1, "DefaultPaperSize = " + .PrinterSettings.DefaultPageSettings.PaperSize.ToString)
            PrintLine(1, "PaperName        = " + .DefaultPageSettings.PaperSize.PaperName)
            PrintLine(1, "Rand             = " + .DefaultPageSettings.Margins.ToString)
            PrintLine(1, "Auflösung        = " + .DefaultPageSettings.PrinterResolution.ToString)

            ' The printer must be set before Print, which raises PrintForm_PrintPage. A printer that
            ' cannot be used (Mono: already when its name is set) is reported, the log closed, and
            ' the default printer (m_pd's) set again, whose paper sizes the next print lists.
            Try
                .DefaultPageSettings.PrinterSettings.PrinterName = m_StdDrucker
                ' The document name carries the Rezept id, so the job can be told apart in the
                ' print queue.
                .DocumentName = "Rezept " + Pat.IDRezept.ToString
                .Print()
            Catch ex As Exception
                FileClose(1)
                .PrinterSettings.PrinterName = m_pd.PrinterSettings.PrinterName
                MsgBox("Das Rezept wurde nicht gedruckt!" & vbCr & ex.Message, MsgBoxStyle.Exclamation, "Hinweis")
            End Try
            ' PrintForm is disposed after both a successful and a failed print.
            .Dispose()
        End With

    End Sub

    Private Sub PrintForm_PrintPage(ByVal sender As Object, ByVal e As System.Drawing.Printing.PrintPageEventArgs) Handles PrintForm.PrintPage

        ' The slots are millimetres and are drawn in points (PtJeMm), as font sizes are:
        ' libgdiplus places text in points whatever the PageUnit.
        e.Graphics.PageUnit = GraphicsUnit.Point
        ' 72 points per inch over 25.4 mm per inch gives about 2.8346 points per millimetre.
        Const PtJeMm As Single = 72 / 25.4

        PrintLine(1, "----------------------------------------------------------------------------------------------------------")
        PrintLine(1, "[Skalierung]")
        PrintLine(1, e.Graphics.PageUnit.ToString)

        Dim g As Graphics = e.Graphics

        Dim i As Integer
        Dim o_IncreasX As Integer = 0
        Dim o_IncreasY As Integer = 0

        Dim rrStempel As Image
        Try
            ' Falls back to img.png when Stempel.png cannot be loaded. If that load fails too, the
            ' exception leaves the handler before anything is drawn.
            rrStempel = Image.FromFile(m_Data.ImgPath & "/Stempel.png")
        Catch ex As Exception
            rrStempel = Image.FromFile(m_Data.ImgPath & "/img.png")
        End Try

        ' Each array runs from 0 to 50. Slot n holds the position for the control at index n - 1,
        ' so index 0 stays unused.
        Dim Left_mm(50), Top_mm(50), Width_mm(50), Height_mm(50) As Decimal

        ' -----------------------------

        i = 1 : Left_mm(i) = 10 : Top_mm(i) = 8 : Width_mm(i) = 80 : Height_mm(i) = 4
        i = i + 1 : Left_mm(i) = 10 : Top_mm(i) = 17 : Width_mm(i) = 80 : Height_mm(i) = 4
        i = i + 1 : Left_mm(i) = 10 : Top_mm(i) = 21 : Width_mm(i) = 63 : Height_mm(i) = 4
        i = i + 1 : Left_mm(i) = 10 : Top_mm(i) = 26 : Width_mm(i) = 80 : Height_mm(i) = 4
        ' -----------------------------
        i = i + 1 : Left_mm(i) = 75 : Top_mm(i) = 22.5D : Width_mm(i) = 25 : Height_mm(i) = 4
        ' -----------------------------
        i = i + 1 : Left_mm(i) = 10 : Top_mm(i) = 31 : Width_mm(i) = 18 : Height_mm(i) = 4
        i = i + 1 : Left_mm(i) = 20 : Top_mm(i) = 31 : Width_mm(i) = 70 : Height_mm(i) = 4
        ' -----------------------------
        i = i + 1 : Left_mm(i) = 10 : Top_mm(i) = 38 : Width_mm(i) = 30 : Height_mm(i) = 4
        i = i + 1 : Left_mm(i) = 37 : Top_mm(i) = 38 : Width_mm(i) = 30 : Height_mm(i) = 4
        i = i + 1 : Left_mm(i) = 70 : Top_mm(i) = 38 : Width_mm(i) = 30 : Height_mm(i) = 4
        ' -----------------------------
        i = i + 1 : Left_mm(i) = 10 : Top_mm(i) = 47 : Width_mm(i) = 30 : Height_mm(i) = 4
        i = i + 1 : Left_mm(i) = 37 : Top_mm(i) = 47 : Width_mm(i) = 30 : Height_mm(i) = 4
        i = i + 1 : Left_mm(i) = 70 : Top_mm(i) = 47 : Width_mm(i) = 30 : Height_mm(i) = 4
        ' -----------------------------
        i = i + 1 : Left_mm(i) = 9 : Top_mm(i) = 56 : Width_mm(i) = 85 : Height_mm(i) = 8
        i = i + 1 : Left_mm(i) = 9 : Top_mm(i) = 65 : Width_mm(i) = 85 : Height_mm(i) = 8
        i = i + 1 : Left_mm(i) = 9 : Top_mm(i) = 73 : Width_mm(i) = 85 : Height_mm(i) = 8
        ' -----------------------------
        i = i + 1 : Left_mm(i) = 100 : Top_mm(i) = 55 : Width_mm(i) = 38 : Height_mm(i) = Width_mm(i) * 261 / 348
        ' -----------------------------
        i = i + 1 : Left_mm(i) = 19 : Top_mm(i) = 515 : Width_mm(i) = 25 : Height_mm(i) = 8
        ' -----------------------------
        i = i + 1
        ' -----------------------------
        i = i + 1 : Left_mm(i) = 25 : Top_mm(i) = 95 : Width_mm(i) = 45 : Height_mm(i) = 8
        ' -----------------------------
        i = 21 : Left_mm(i) = 3 : Top_mm(i) = 8
        ' Slots 21 to 34 set only Left and Top, leaving Width and Height at 0. That suits the X
        ' marks, which are drawn at a point without a box. Slot 19 is left at zero entirely.
        i = i + 1 : Left_mm(i) = 3 : Top_mm(i) = 14.5D ' OK bis hier hin
        i = i + 1 : Left_mm(i) = 3 : Top_mm(i) = 21
        i = i + 1 : Left_mm(i) = 3 : Top_mm(i) = 29.5D
        i = i + 1 : Left_mm(i) = 3 : Top_mm(i) = 38
        i = i + 1 : Left_mm(i) = 3 : Top_mm(i) = 46.5D
        i = i + 1 : Left_mm(i) = 3 : Top_mm(i) = 59.5D
        i = i + 1 : Left_mm(i) = 3 : Top_mm(i) = 68
        i = i + 1 : Left_mm(i) = 3 : Top_mm(i) = 76.5D
        i = i + 1 : Left_mm(i) = 90 : Top_mm(i) = 9
        i = i + 1 : Left_mm(i) = 95 : Top_mm(i) = 9
        i = i + 1 : Left_mm(i) = 100 : Top_mm(i) = 9
        i = i + 1 : Left_mm(i) = 105 : Top_mm(i) = 9
        i = i + 1 : Left_mm(i) = 112 : Top_mm(i) = 9


        PrintLine(1, "----------------------------------------------------------------------------------------------------------")
        PrintLine(1, "[X Btn]")

        ' Recreated in each branch below, with the old font disposed first, so only one font is
        ' alive at a time.
        Dim myFont As Font = New Font("Arial", 16.0F)

        i = 0
        Dim str As String
        ' i counts the position of c within the container, so Controls(i) below is c itself. The
        ' container may hold at most 50 controls, because slot i + 1 must stay within the arrays.
        For Each c As System.Windows.Forms.Control In PreViewFrm.Controls(0).Controls

            ' A DTP control draws nothing but still advances i, so it uses up a slot.
            If c.Name = "DTP" Then
            Else
                ' InStr returns a 1-based position or 0, so any name containing 01 counts as true.
                ' Such a control prints a 16 pt X at the slot's top-left corner instead of its
                ' text.
                If InStr(PreViewFrm.Controls(0).Controls(i).Name, "01") Then
                    str = "X"
                    myFont.Dispose()
                    myFont = New Font("Arial", 16.0F)
                    e.Graphics.DrawString(str, myFont, Brushes.Black, (Left_mm(i + 1) + o_IncreasX) * PtJeMm, (Top_mm(i + 1) + o_IncreasY) * PtJeMm)
                Else
                    str = PreViewFrm.Controls(0).Controls(i).Text
                    myFont.Dispose()
                    myFont = New Font("Arial", 9.0F)
                    ' Slot 1 (Left 10, Top 8, Width 80, Height 4 mm) becomes a box at 28.35, 22.68
                    ' points, sized 226.77 by 11.34. The text wraps inside that box.
                    e.Graphics.DrawString(str, myFont, Brushes.Black, New RectangleF((Left_mm(i + 1) + o_IncreasX) * PtJeMm, (Top_mm(i + 1) + o_IncreasY) * PtJeMm, Width_mm(i + 1) * PtJeMm, Height_mm(i + 1) * PtJeMm))
                    ' Logs the control index, its name and the slot's left and top in millimetres,
                    ' including the offsets.
                    PrintLine(1, i & " " & c.Name & "  " & Left_mm(i + 1) + o_IncreasX & "  " & Top_mm(i + 1) + o_IncreasY)
                End If

                ' The branch above has already drawn the stamp control's own text. The image then
                ' goes over the same slot.
                Select Case c.Name
                    Case "ArztStempel"
                        ' The stamp uses slot 17: 38 mm wide and 38 * 261 / 348 = 28.5 mm high,
                        ' which keeps a 348:261 aspect.
                        Dim p As New Point(CType((Left_mm(i + 1) + o_IncreasX) * PtJeMm, Int32), CType((Top_mm(i + 1) + o_IncreasY) * PtJeMm, Int32))
                        ' For slot 17 this gives 283, 156, 108 by 81 points, since CType rounds
                        ' each Single to the nearest integer.
                        Dim r As New Rectangle(p.X, p.Y, CType(Width_mm(i + 1) * PtJeMm, Int32), CType(Height_mm(i + 1) * PtJeMm, Int32))
                        g.DrawImage(rrStempel, r)
                End Select
            End If

            ' Advanced for every control, drawn or not, so slots stay tied to control positions.
            i += 1

        Next
        myFont.Dispose()
        ' The stamp image is loaded anew on each page, so it is released here.
        rrStempel.Dispose()

        ' The Graphics belongs to the print controller, which ends the page with it: it is not
        ' disposed here.
        ' Closes the log opened in PrintRezept. HasMorePages is never set, so this handler runs
        ' once per job.
        FileClose(1)

    End Sub

End Module
