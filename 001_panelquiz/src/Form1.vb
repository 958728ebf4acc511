''' <summary>
''' A photo-guessing quiz in which Start runs a timer, and each tick picks one of twenty tiles at
''' random, counts the tick on the button and repaints so only that tile shows. The answer button
''' stops the timer, checks the typed guess, then shows the whole photo and resets the count. The
''' judge field carries the mode from the click handlers to Paint.
''' </summary>
Public Class Form1

    Private newimage As System.Drawing.Image = System.Drawing.Image.FromFile("c:\neko.jpg")
    Private rect(19) As System.Drawing.Rectangle
    Private pos As Byte
    Private rnd As New System.Random
    Private judge As Byte = 0
    Private timecount As Integer = 0

    ''' <summary>
    ''' Values for judge; its initial 0 matches neither, so nothing is drawn before Start.
    ''' </summary>
    Const game As Integer = 1
    Const open As Integer = 2

    Public Sub New()
        InitializeComponent()
        AddHandler Me.Load, AddressOf Form1_Load
    End Sub

    Private Sub Form1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs)

        ' 20 pieces of 60x50 in 5 columns and 4 rows tile the 300x200 photo.
        For i As Integer = 0 To 19
            rect(i) = New System.Drawing.Rectangle((i Mod 5) * 60, (i \ 5) * 50, 60, 50)
        Next

    End Sub

    Private Sub Form1_Paint(ByVal sender As System.Object, _
    ByVal e As System.Windows.Forms.PaintEventArgs) Handles MyBase.Paint

        If judge = game Then
            ' Source and destination are the same rectangle, so each tile appears at its own spot
            ' in the photo.
            e.Graphics.DrawImage(newimage, rect(pos), rect(pos), System.Drawing.GraphicsUnit.Pixel)
        ElseIf judge = open Then
            e.Graphics.DrawImage(newimage, 0, 0, 300, 200)
        End If

    End Sub

    Private Sub Timer1_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer1.Tick

        ' Next excludes its upper bound, so pos is 0 to 19.
        pos = CByte(rnd.Next(0, 20))
        timecount += 1
        Button1.Text = CStr(timecount)
        Me.Refresh()

    End Sub

    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) _
    Handles Button1.Click

        Label1.Visible = False
        Timer1.Enabled = True
        judge = game
        Button2.Enabled = True

    End Sub

    Private Sub Button2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) _
    Handles Button2.Click

        Timer1.Enabled = False
        Dim answer As String = InputBox("答えは？")

        If (answer = "ねこ" Or answer = "猫") Then
            MessageBox.Show("正解！")
        ElseIf (answer = "") Then
            ' An empty reply returns with the timer stopped and the photo still hidden.
            Exit Sub
        Else
            MessageBox.Show("残念！")
        End If

        judge = open
        Button1.Text = "スタート！"
        timecount = 0
        Button2.Enabled = False
        Me.Refresh()

    End Sub

End Class
