' Stand-in for Microsoft Excel (COM, Microsoft.Office.Interop.Excel), which this machine does not
' have: the members that Rechnung.vb calls, handing the workbook work on to ClosedXML.
Imports ClosedXML.Excel

Namespace Global.Microsoft.Office.Interop.Excel

    Public Class Application
        ''' <summary>Excel shows the workbook; the stand-in has no window to show it in.</summary>
        Public Visible As Boolean
        Public ReadOnly Workbooks As New Workbooks

        ''' <summary>The Excel version whose file format ClosedXML writes (.xlsx).</summary>
        Public ReadOnly Property Version As String
            Get
                Return "16.0"
            End Get
        End Property
    End Class

    Public Class Workbooks
        ''' <summary>A new workbook made from the template file.</summary>
        Public Function Add(ByVal Template As String) As Workbook
            Return New Workbook(New XLWorkbook(Template))
        End Function
    End Class

    Public Class Workbook
        Private ReadOnly Book As XLWorkbook
        Public Saved As Boolean
        ''' <summary>Excel raises it when the user closes the workbook; the stand-in has no window to close.</summary>
        Public Event BeforeClose(ByRef Cancel As Boolean)

        Friend Sub New(ByVal Book As XLWorkbook)
            Me.Book = Book
        End Sub

        Public Function Sheets(ByVal Index As Integer) As Worksheet
            Return New Worksheet(Book.Worksheet(Index))
        End Function

        Public Sub SaveAs(ByVal FileName As String)
            Book.SaveAs(FileName)
            Saved = True
        End Sub

        Public Sub SaveCopyAs(ByVal FileName As String)
            Book.SaveAs(FileName)
        End Sub
    End Class

    Public Class Worksheet
        Private ReadOnly Sheet As IXLWorksheet

        Friend Sub New(ByVal Sheet As IXLWorksheet)
            Me.Sheet = Sheet
        End Sub

        Public Function Range(ByVal Address As String) As Range
            Return New Range(Sheet.Range(Address))
        End Function
    End Class

    Public Class Range
        Private ReadOnly Cells As IXLRange

        Friend Sub New(ByVal Cells As IXLRange)
            Me.Cells = Cells
        End Sub

        Public Property Value As Object
            Get
                Return Cells.FirstCell().Value
            End Get
            Set(ByVal Wert As Object)
                Cells.Value = Wert
            End Set
        End Property
    End Class

End Namespace
