''' <summary>
''' The card window: OpenForm writes the card read last into its two labels, and its button opens a
''' new prescription for the selected card.
''' </summary>
Public Class frm_EGK
    Inherits frm_Orgin

    Public Sub New(ByRef MdiParent As Form, ByVal DataPath As String)
        MyBase.New(MdiParent)
        Me.Text = "  Versichertenkarte"
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.BackColor = Color.White

        Dim Left As Integer = 20
        For Each LabelName As String In {"Per_Data_01", "Per_Data_02"}
            Dim Lbl As New Label()
            With Lbl
                .Name = LabelName
                .AutoSize = True
                .Left = Left
                .Top = 20
                .Font = New Font("Arial", 10, FontStyle.Regular)
            End With
            Me.Controls.Add(Lbl)
            StammdatenCollection_load.AddLast(Lbl)
            Left = 420
        Next

        ' Named after the window it opens, so that Enter in the search list (KeyCol) opens it too.
        Dim Btn_Rezept As New System.Windows.Forms.Button
        With Btn_Rezept
            .Name = "frm_Rezept"
            .Text = "Rezept"
            .Size = New Size(100, 30)
            .Left = 420
            .Top = 150
        End With
        AddHandler Btn_Rezept.Click, AddressOf Btn_Rezept_Click
        Me.Controls.Add(Btn_Rezept)
        KeyCol.Clear()
        KeyCol.AddLast(Btn_Rezept)
    End Sub

    Private Sub Btn_Rezept_Click(ByVal sender As Object, ByVal e As EventArgs)
        ' A new prescription, not the last one.
        Pat.IDRezept = 0
        OpenForm(CType(sender, Control).Name)
    End Sub

End Class
