Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Windows.Forms
Imports WeldeVik.Controls
Imports WeldeVik.Drawing.IsiDraw

Public Class CardCtlTests
    Private Class TestCard
        Inherits CardCtl
        Public Sub New()
            Size = New Size(496, 448)
            Grid = False
        End Sub
        Public Sub Mouse(x As Integer, y As Integer, Optional x2 As Integer = -1, Optional y2 As Integer = -1)
            OnMouseDown(New MouseEventArgs(MouseButtons.Left, 1, x, y, 0))
            If x2 >= 0 Then OnMouseMove(New MouseEventArgs(MouseButtons.Left, 0, x2, y2, 0))
            OnMouseUp(New MouseEventArgs(MouseButtons.Left, 1, If(x2 >= 0, x2, x), If(y2 >= 0, y2, y), 0))
        End Sub
        ''' <summary>A right-button press as the window system delivers it (the press captures the mouse).</summary>
        Public Sub RightPress(x As Integer, y As Integer)
            WndProc(Message.Create(Handle, &H204, New IntPtr(2), New IntPtr((y << 16) Or x)))
        End Sub
        Public Function Key(k As Keys) As Boolean
            Return ProcessCmdKey(New Message(), k)
        End Function
    End Class

    Private ReadOnly fnt As New Font(FontFamily.GenericSansSerif, 10)

    Private Shared Function Render(c As CardCtl) As Bitmap
        Dim b As New Bitmap(c.Width, c.Height)
        c.DrawToBitmap(b, New Rectangle(0, 0, c.Width, c.Height))
        Return b
    End Function

    Private Shared Function Count(b As Bitmap, test As Func(Of Color, Boolean)) As Integer
        Dim n = 0
        For x = 0 To b.Width - 1 Step 2
            For y = 0 To b.Height - 1 Step 2
                If test(b.GetPixel(x, y)) Then n += 1
            Next
        Next
        Return n
    End Function

    Private Shared Function Dark(c As Color) As Boolean
        Return c.A > 200 AndAlso c.GetBrightness() < 0.3
    End Function

    Private Shared Function TempDir() As String
        Dim d = Path.Combine(Path.GetTempPath(), "cardctl_" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(d)
        Using b As New Bitmap(40, 50), g = Graphics.FromImage(b)
            g.Clear(Color.Blue)
            b.Save(Path.Combine(d, "photo.png"), Imaging.ImageFormat.Png)
        End Using
        CardCtl.DataDirectory = d
        Return d
    End Function

    Private Function Layout(c As CardCtl) As CardCtl
        c.AddObject(New Point(30, 30), New Point(200, 30), Color.Black, 3)
        c.AddObject(New Point(30, 150), New RectangleF(0, 0, 0.5F, 0.25F), Color.Black, 2)
        c.AddObject(New Point(200, 150), New RectangleF(0, 0, 0.5F, 0.25F), Color.Black, 1, True)
        c.AddObject(New Point(40, 60), New RectangleF(0, 0, 1.5F, 0.25F), "Name", fnt, False).FieldName = "Name"
        c.AddObject(New Point(40, 100), New RectangleF(0, 0, 2, 0.25F), fnt, "Last", ", ", "First")
        c.AddObject(New Point(40, 170), New RectangleF(0, 0, 2, 0.4F), "ID").FieldName = "ID"
        c.AddObject(New Point(250, 40), New RectangleF(0, 0, 0.8F, 1), "photo.png", True)
        Return c
    End Function

    <Fact>
    Public Sub LayOutEveryKindAndPaint()
        TempDir()
        Dim c = Layout(New TestCard())
        Assert.Equal(7, c.Fields.Count)
        Dim blank = Count(Render(c), AddressOf Dark)
        c.SetFieldText("Name", "Ann Lee")
        c.SetFieldText("ID", "A123")
        Assert.Equal("Ann Lee", CType(c.Fields(3), TextRect).Text)
        Assert.Equal("A123", CType(c.Fields(1), BarcodeRect).Text)
        Dim b = Render(c)
        Assert.True(Count(b, AddressOf Dark) > blank)
        Assert.True(Count(b, Function(p) p.B > 200 AndAlso p.R < 50) > 20)
    End Sub

    <Fact>
    Public Sub SelectMoveResizeDeleteWithMouseAndKeys()
        Dim c As New TestCard()
        Dim t = c.AddObject(New Point(100, 100), New RectangleF(0, 0, 1, 0.5F), "Text", fnt, True)
        c.Mouse(5, 5)
        c.Key(Keys.Delete)
        Assert.Equal(1, c.Fields.Count)
        Dim start = t.Location
        c.Mouse(120, 120, 180, 150)
        Assert.True(t.Location.X > start.X + 0.25F AndAlso t.Location.Y > start.Y)
        Dim w = t.Size.Width
        c.Key(Keys.Right Or Keys.Shift)
        Assert.Equal(w + c.GridSize, t.Size.Width, 3)
        c.Key(Keys.Delete)
        Assert.Equal(0, c.Fields.Count)
        Assert.True(c.Dirty)
    End Sub

    <Theory>
    <InlineData("card.lay")>
    <InlineData("card.soap")>
    Public Sub SerializeRoundTrip(name As String)
        Dim file = Path.Combine(TempDir(), name)
        Dim c = Layout(New TestCard())
        c.CardType = CardType.CR90_PVC
        c.BackGroundColor = Color.Yellow
        c.SetFieldText("First", "Ann")
        c.SerializeCards(file)
        Assert.False(c.Dirty)
        Dim d As New TestCard()
        Assert.True(d.DeserializeCards(file))
        Assert.Equal(7, d.Fields.Count)
        Assert.Equal(CardType.CR90_PVC, d.CardType)
        Assert.Equal(Color.Yellow.ToArgb(), d.BackGroundColor.ToArgb())
        Assert.Equal(3.625F, d.CardTemplate.CardSize.Width)
        Assert.Equal("Last, Ann", CType(d.Fields(2), MultiField).Text)
        Assert.IsType(GetType(Line), d.Fields(6))
        Assert.True(Count(Render(d), Function(p) p.B > 200 AndAlso p.R < 50) > 20)
        Assert.NotNull(CType(d.Fields(0), ImageRect).image)
    End Sub

    <Fact>
    Public Sub PrintCardAndMultiToBitmap()
        TempDir()
        Dim c = Layout(New TestCard())
        c.BackGroundColor = Color.Yellow
        For Each rounded In {True, False}
            Using b As New Bitmap(400, 300), g = Graphics.FromImage(b)
                g.Clear(Color.White)
                If rounded Then c.PrintCard(g, True) Else c.PrintCardMulti(g, True, False)
                Assert.False(c.IsPrinting())
                Assert.Equal(Color.Yellow.ToArgb(), b.GetPixel(CInt(g.DpiX * 3), 5).ToArgb())
                Assert.True(Count(b, AddressOf Dark) > 50)
            End Using
        Next
    End Sub

    <Fact>
    Public Sub UnfilledRectIsPickedOnItsBorderOnly()
        Dim c As New TestCard()
        c.AddObject(New Point(100, 100), New RectangleF(0, 0, 2, 1), Color.Black, 1)
        c.Mouse(450, 400)
        c.Key(Keys.Delete)
        Assert.Equal(1, c.Fields.Count)
        ' The snapped left and top edges, drawn at the card's scale.
        c.Mouse(104, 104)
        c.Key(Keys.Delete)
        Assert.Equal(0, c.Fields.Count)
    End Sub

    <Fact>
    Public Sub ZoomedCardIsDrawnAtItsScale()
        Dim c As New TestCard()
        c.Zoom = 2
        Assert.Equal(c.BackGroundColor.ToArgb(), Render(c).GetPixel(c.Width * 3 \ 4, c.Height * 3 \ 4).ToArgb())
    End Sub

    <Fact>
    Public Sub ZoomedHandleIsPickedWhereItIsDrawn()
        Dim c As New TestCard()
        c.Zoom = 2
        Dim r = c.AddObject(New Point(100, 100), New RectangleF(0, 0, 1, 0.5F), Color.Black, 1)
        c.ShowHighlight = False
        Dim plain = Render(c)
        c.ShowHighlight = True
        Dim shown = Render(c)
        ' The lower right handle: the drawn handles' farthest 8-pixel box.
        Dim right = 0, bottom = 0
        For x = 0 To shown.Width - 1
            For y = 0 To shown.Height - 1
                If shown.GetPixel(x, y) <> plain.GetPixel(x, y) Then right = Math.Max(right, x) : bottom = Math.Max(bottom, y)
            Next
        Next
        Dim size = r.Size
        c.Mouse(right - 4, bottom - 4, right + 36, bottom + 26)
        Assert.True(r.Size.Width > size.Width AndAlso r.Size.Height > size.Height, r.Size.ToString())
    End Sub

    <Fact>
    Public Sub PropertyPageButtonsLieInsideTheForm()
        Using f As New ppRect()
            f.Show()
            Application.DoEvents()
            Dim buttons = All(f).OfType(Of Button)().Where(Function(b) b.Text = "OK" OrElse b.Text = "Cancel").ToList()
            Assert.Equal(2, buttons.Count)
            Assert.All(buttons, Sub(b) Assert.True(f.ClientRectangle.Contains(f.RectangleToClient(b.RectangleToScreen(b.ClientRectangle))), b.Text))
        End Using
    End Sub

    Private Shared Function All(c As Control) As IEnumerable(Of Control)
        Return c.Controls.Cast(Of Control)().SelectMany(Function(x) New Control() {x}.Concat(All(x)))
    End Function

    <Fact>
    Public Sub RightClickMenuLeavesNoMouseCapture()
        Using f As New Form(), c As New TestCard()
            f.Controls.Add(c)
            f.Show()
            c.AddObject(New Point(100, 100), New RectangleF(0, 0, 1, 1), Color.Black, 1, True)
            ' The shape's menu is closed by hiding its window (Mono's menu), as a click elsewhere would.
            Dim wnd As Reflection.FieldInfo = GetType(Menu).GetField("Wnd", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
            AddHandler c.ContextMenuChanged, Sub() c.BeginInvoke(New Action(Sub() CType(wnd.GetValue(c.ContextMenu), Control).Hide()))
            c.RightPress(120, 120)
            Assert.NotNull(c.ContextMenu)
            Assert.False(c.Capture)
        End Using
    End Sub

    <Fact>
    Public Sub PhotoIsTurnedAsItsOrientationTagSays()
        ' A 40 x 20 photo with red top rows, tagged "row 0 is the visual right side" (EXIF orientation 6).
        Dim jpeg As New MemoryStream()
        Using b As New Bitmap(40, 20), g = Graphics.FromImage(b)
            g.Clear(Color.White)
            g.FillRectangle(Brushes.Red, 0, 0, 40, 3)
            b.Save(jpeg, Imaging.ImageFormat.Jpeg)
        End Using
        Dim exif As Byte() = {&HFF, &HE1, 0, 34, &H45, &H78, &H69, &H66, 0, 0, &H49, &H49, &H2A, 0, 8, 0, 0, 0,
                              1, 0, &H12, 1, 3, 0, 1, 0, 0, 0, 6, 0, 0, 0, 0, 0, 0, 0}
        Dim data = jpeg.ToArray()
        Dim file = Path.Combine(TempDir(), "turned.jpg")
        IO.File.WriteAllBytes(file, data.Take(2).Concat(exif).Concat(data.Skip(2)).ToArray())
        Dim photo = Image.FromFile(file)
        Dim upright = CType(CardCtl.ResizeRotateImage(photo, True, 1000), Bitmap)
        Assert.Equal(New Size(20, 40), upright.Size)
        Assert.True(upright.GetPixel(18, 20).G < 100)
        Assert.True(upright.GetPixel(1, 20).G > 200)
    End Sub

    <Fact>
    Public Sub MultiFieldWritesSeparatorOnlyBetweenValues()
        Dim c As New TestCard()
        Dim m = c.AddObject(New Point(50, 50), New RectangleF(0, 0, 2, 0.3F), fnt, "Last", ", ", "First")
        c.SetFieldText("Last", "")
        c.SetFieldText("First", "Ann")
        Assert.Equal("Ann", m.Text)
        c.SetFieldText("Last", "Lee")
        Assert.Equal("Lee, Ann", m.Text)
        c.DeleteField("First")
        Assert.Equal(0, c.Fields.Count)
    End Sub

    <Fact>
    Public Sub NewestIsOnTopAndHiddenIsNotHit()
        Dim c As New TestCard()
        Dim a = c.AddObject(New Point(100, 100), New RectangleF(0, 0, 1, 1), Color.Red, 1, True)
        Dim b = c.AddObject(New Point(100, 100), New RectangleF(0, 0, 1, 1), Color.Blue, 1, True)
        Dim p As New PointF(b.Location.X + 0.5F, b.Location.Y + 0.5F)
        Assert.Same(b, c.Fields.ObjectAt(p, Nothing))
        c.Fields.MoveObjectToBottom(b)
        Assert.Same(a, c.Fields.ObjectAt(p, Nothing))
        a.FieldName = "Back"
        c.SetVisible("Back", False)
        Assert.Same(b, c.Fields.ObjectAt(p, Nothing))
    End Sub

    <Fact>
    Public Sub UnknownCardTypeInFileIsRefused()
        Dim file = Path.Combine(TempDir(), "bad.lay")
        Using st = IO.File.Create(file)
            Dim f As New BinaryFormatter()
            For Each o In New Object() {4, New IsiObjectCollection(), "", CardLayout.Landscape, "NO_SUCH_CARD"}
                f.Serialize(st, o)
            Next
        End Using
        Dim ex = Assert.ThrowsAny(Of Exception)(Function() New TestCard().DeserializeCards(file))
        Assert.Contains("NO_SUCH_CARD", ex.Message)
    End Sub
    <Fact>
    Public Sub ProgramNamesLoadSaveAndFillFromRecord()
        Dim dir = TempDir()
        Dim c As New TestCard()
        c.AddText(New Point(40, 60), New RectangleF(0, 0, 1.5F, 0.25F), "Name", Guid.NewGuid(), False).BindField("Name")
        c.AddMultiField(New Point(40, 100), New RectangleF(0, 0, 2, 0.25F), Guid.NewGuid(), "", "Last", "").AddCondition(" ", "First")
        c.SaveCard(dir, "layout.card")
        Dim d As New TestCard(), size = 0
        Assert.True(d.LoadCard(dir, "layout.card", size) AndAlso d.IsLoaded)
        Assert.True(size > 0 AndAlso d.HasField("First") AndAlso Not d.HasField("Age"))
        Dim t As New Data.DataTable()
        t.Columns.Add("Name") : t.Columns.Add("Last") : t.Columns.Add("First")
        d.DataRow = t.Rows.Add("Ann Lee", "Lee", "Ann")
        Assert.Equal("Ann Lee", CType(d.Fields(1), TextRect).Text)
        Assert.Equal("Lee Ann", CType(d.Fields(0), MultiField).Text)
        d.ClearValues()
        Assert.Equal("", CType(d.Fields(0), MultiField).Text)
    End Sub
End Class
