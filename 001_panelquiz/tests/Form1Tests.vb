Imports System.Reflection

''' <summary>
''' Drives the quiz window Form1 through its buttons and checks what it paints against a known
''' image. The shared constructor writes that image before any test builds a form. Opened shows a
''' fresh form, Click presses a control by name, and WaitFor pumps messages until Button1's caption
''' reaches a count. Answer presses Button2 while a timer fills in or closes the modal dialogs it
''' opens. Painted and PixelsOtherThan render OnPaint onto a bitmap and list the pixels that differ
''' from an expected colour.
''' </summary>
Public Class Form1Tests

    Private Shared ReadOnly photo As New Bitmap(300, 200)

    Shared Sub New()
        ' A photo made here, each pixel its own colour, at the path Form1 opens.
        For x As Integer = 0 To 299
            For y As Integer = 0 To 199
                ' Red scales x to the range 0 to 255, green is y and blue stays 200: x = 150, y =
                ' 40 gives (127, 40, 200).
                photo.SetPixel(x, y, Color.FromArgb(x * 255 \ 299, y, 200))
            Next
        Next
        photo.Save("c:\neko.jpg", Imaging.ImageFormat.Png)
    End Sub

    Private Shared Function Opened() As panelquiz.Form1
        Dim f As New panelquiz.Form1()
        f.Show()
        Return f
    End Function

    Private Shared Sub Click(ByVal f As Form, ByVal strButton As String)
        CType(f.Controls(strButton), Button).PerformClick()
    End Sub

    Private Shared Sub WaitFor(ByVal f As Form, ByVal strButton1 As String)
        ' DoEvents lets Form1's timer ticks run on this thread while it waits. After ten seconds
        ' the loop gives up, and the assert then reports the caption that was actually reached.
        Dim stopAt As DateTime = DateTime.Now.AddSeconds(10)
        Do Until f.Controls("Button1").Text = strButton1 OrElse DateTime.Now > stopAt
            Application.DoEvents()
            Threading.Thread.Sleep(20)
        Loop
        Assert.Equal(strButton1, f.Controls("Button1").Text)
    End Sub

    ' Clicks 答え！ and answers the modal dialogs: the input box gets the answer, and each message
    ' box's text is kept. Returns those texts.
    Private Shared Function Answer(ByVal f As Form, ByVal strAnswer As String) As List(Of String)
        Dim shown As New List(Of String)
        ' A Windows Forms timer is used because PerformClick on Button2 does not return until its
        ' modal dialogs close; the ticks run inside those dialogs' message loops.
        Dim t As New Timer With {.Interval = 100}
        AddHandler t.Tick, Sub()
                               ' The list is copied first because clicking OK closes dialogs,
                               ' which changes OpenForms during the loop.
                               For Each d As Form In Application.OpenForms.Cast(Of Form)().Where(Function(o) o IsNot f AndAlso o.Visible).ToArray()
                                   ' A dialog with a text box is taken as the input box. Any other
                                   ' dialog is read as a message box through its private field.
                                   Dim box As TextBox = d.Controls.OfType(Of TextBox)().FirstOrDefault()
                                   If box IsNot Nothing Then
                                       box.Text = strAnswer
                                   Else
                                       shown.Add(CStr(d.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(d)))
                                   End If
                                   d.Controls.OfType(Of Button)().First(Function(b) b.Text = "OK").PerformClick()
                               Next
                           End Sub
        t.Start()
        Click(f, "Button2")
        t.Stop()
        Return shown
    End Function

    ' What Form1 paints over a black 300x200 area.
    Private Shared Function Painted(ByVal f As Form) As Bitmap
        Dim shot As New Bitmap(300, 200)
        Using g As Graphics = Graphics.FromImage(shot)
            g.Clear(Color.Black)
            ' OnPaint is protected, so it is called through reflection onto the bitmap's graphics,
            ' and pixels that Form1 leaves unpainted stay black.
            GetType(Control).GetMethod("OnPaint", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(f, {New PaintEventArgs(g, New Rectangle(0, 0, 300, 200))})
        End Using
        Return shot
    End Function

    Private Shared Function PixelsOtherThan(ByVal shot As Bitmap, ByVal expected As Func(Of Integer, Integer, Color)) As List(Of Point)
        Dim other As New List(Of Point)
        For x As Integer = 0 To 299
            For y As Integer = 0 To 199
                ' ARGB integers are compared because Color equality also weighs the colour's name,
                ' so Color.Black and an equal FromArgb colour would not match.
                If shot.GetPixel(x, y).ToArgb() <> expected(x, y).ToArgb() Then other.Add(New Point(x, y))
            Next
        Next
        Return other
    End Function

    <Fact>
    Public Sub StartOpensTheQuizWindow()
        Using f As Form = Opened()
            Assert.Equal("これは何の写真？", f.Text)
            Assert.True(f.Controls("Label1").Visible)
            Assert.True(f.Controls("Button1").Enabled)
            Assert.Equal("スタート！", f.Controls("Button1").Text)
            Assert.False(f.Controls("Button2").Enabled)
        End Using
    End Sub

    <Fact>
    Public Sub PlayShowsOnePieceOfThePhotoAtItsPlaceEachSecond()
        Using f As Form = Opened()
            Click(f, "Button1")
            WaitFor(f, "1")
            Assert.False(f.Controls("Label1").Visible)
            Assert.True(f.Controls("Button2").Enabled)
            ' The piece is the 60x50 cell of the grid that the first painted pixel falls in.
            Dim shot As Bitmap = Painted(f)
            Dim first As Point = PixelsOtherThan(shot, Function(x, y) Color.Black).First()
            ' The first pixel found, scanning columns left to right, fixes the cell: (130, 70)
            ' gives the cell at (120, 50), one of 5 by 4 cells.
            Dim piece As New Rectangle((first.X \ 60) * 60, (first.Y \ 50) * 50, 60, 50)
            ' Inside the cell the photo's own pixels must appear at the same coordinates; outside
            ' it, only black.
            Assert.Empty(PixelsOtherThan(shot, Function(x, y) If(piece.Contains(x, y), photo.GetPixel(x, y), Color.Black)))
            WaitFor(f, "2")
            ' Over many ticks each of the 20 pieces comes up, the last one too.
            Dim tick As MethodInfo = GetType(panelquiz.Form1).GetMethod("Timer1_Tick", BindingFlags.NonPublic Or BindingFlags.Instance)
            ' Timer1_Tick is invoked directly 500 times, and the distinct values of the private
            ' field pos are gathered; the test expects 20 of them.
            Dim pos As FieldInfo = GetType(panelquiz.Form1).GetField("pos", BindingFlags.NonPublic Or BindingFlags.Instance)
            Dim shown As New HashSet(Of Object)
            For i As Integer = 1 To 500
                tick.Invoke(f, {f, EventArgs.Empty})
                shown.Add(pos.GetValue(f))
            Next
            Assert.Equal(20, shown.Count)
        End Using
    End Sub

    <Theory>
    <InlineData("猫", "正解！")>
    <InlineData("いぬ", "残念！")>
    Public Sub AnswerTellsRightOrWrongThenShowsTheWholePhoto(ByVal strAnswer As String, ByVal strMessage As String)
        Using f As Form = Opened()
            Click(f, "Button1")
            WaitFor(f, "1")
            Assert.Equal({strMessage}, Answer(f, strAnswer))
            Assert.Equal("スタート！", f.Controls("Button1").Text)
            Assert.False(f.Controls("Button2").Enabled)
            Assert.Empty(PixelsOtherThan(Painted(f), Function(x, y) photo.GetPixel(x, y)))
            ' The count starts again from 0.
            Click(f, "Button1")
            WaitFor(f, "1")
        End Using
    End Sub

    <Fact>
    Public Sub EmptyAnswerShowsNothingAndKeepsTheCount()
        Using f As Form = Opened()
            Click(f, "Button1")
            WaitFor(f, "1")
            ' An empty answer opens no message box. Button1 still reading 1 and then reaching 2
            ' shows that the count carries on.
            Assert.Empty(Answer(f, ""))
            Assert.Equal("1", f.Controls("Button1").Text)
            Assert.True(f.Controls("Button2").Enabled)
            Click(f, "Button1")
            WaitFor(f, "2")
        End Using
    End Sub

End Class
