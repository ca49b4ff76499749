Imports System.Windows.Forms
Imports RenraRia.Dialog.Helper
Imports RenraRia.Dialog.Routinen.Controls.Hack
Imports R = RenraRia.Dialog.Routinen

''' <summary>The WinForms helpers on real controls of a shown form (xvfb).</summary>
Public Class DialogTests

    ''' <summary>
    ''' The form is shown and messages are pumped, so handles and layout exist before the helpers
    ''' draw or measure.
    ''' </summary>
    Private Shared Function Shown(ParamArray controls() As Control) As Form
        Dim f As New Form With {.Name = "f"}
        f.Controls.AddRange(controls)
        f.Show() : Application.DoEvents()
        Return f
    End Function

    ''' <summary>
    ''' The pixel is taken from the middle column at height y, so two bars can be compared at the
    ''' same height.
    ''' </summary>
    Private Shared Function Px(b As Bitmap, y As Integer) As Integer
        Return b.GetPixel(b.Width \ 2, y).ToArgb()
    End Function

    <Fact>
    Public Sub BarsPaintControlsAndBitmapsAndGrayKeepsBrightness()
        ' p3 and p4 carry colour text in Tag, and the calls on them get no Color argument.
        Dim p1 As New Panel With {.Height = 40}, p2 As New Panel With {.Height = 40}, p3 As New Panel With {.Height = 40, .Tag = "0-128-255:Red"}, p4 As New Panel With {.Height = 40, .Tag = "Blue"}
        Using f = Shown(p1, p2, p3, p4)
            R.Graphics.GenerateBackgroundImageGlassBar(p1, Color.Red)
            R.Graphics.GenerateBackgroundImagePressedGlassBar(p2, Color.Red)
            R.Graphics.GenerateBackgroundImageVistaBar(p3, 0)
            R.Graphics.GenerateBackgroundImageGlassBar(p4)
            For Each p In {p1, p2, p3, p4}
                ' Every generated background image is 10 pixels wide and as tall as its panel.
                Assert.Equal(New Size(10, 40), p.BackgroundImage.Size)
            Next
            R.Graphics.GenerateBackgroundImageVistaBar(p1, Color.Green)
            ' Painting p1 with a Vista bar replaces its glass bar, so it must now differ from the
            ' pressed glass bar on p2.
            Assert.NotEqual(Px(p1.BackgroundImage, 5), Px(p2.BackgroundImage, 5))
            Using g = p1.CreateGraphics()
                R.Graphics.DrawVistaBar(p1.ClientRectangle, g, R.Graphics.BarType.Hover)
                R.Graphics.DrawGlassBar(p1.ClientRectangle, Color.Blue, g)
                Dim face = R.Drawing.FacePath.CalculateStandardFacePath(p1.ClientRectangle)
                ' DrawVistaBar and DrawGlassBar also accept the rounded path from FacePath instead
                ' of a rectangle.
                R.Graphics.DrawVistaBar(face, g, R.Graphics.BarType.Pressed) : R.Graphics.DrawGlassBar(face, Color.Blue, g)
            End Using
        End Using
        Dim glass = R.Graphics.GenerateBackgroundImageGlassBar(Color.Blue, New Size(8, 30))
        Dim pressed = R.Graphics.GenerateBackgroundImagePressedGlassBar(Color.Blue, New Size(8, 30))
        ' The overloads that return a Bitmap give the glass and pressed bars different colours at
        ' y = 25.
        Assert.NotEqual(Px(glass, 25), Px(pressed, 25))
        Dim bmp As New Bitmap(8, 30)
        Using g = System.Drawing.Graphics.FromImage(bmp)
            R.Graphics.DrawVistaBar(New Rectangle(0, 0, 8, 30), g, R.Graphics.BarType.Standard)
        End Using
        ' The standard Vista bar is a vertical gradient, with red between 240 and 250 at the top
        ' and between 205 and 219 at the bottom.
        Assert.InRange(bmp.GetPixel(4, 0).R, 240, 250) : Assert.InRange(bmp.GetPixel(4, 29).R, 205, 219)
        Dim gray = R.Graphics.ConvertBitmapColorToGray(glass)
        Dim c = glass.GetPixel(4, 25), gc = gray.GetPixel(4, 25)
        Assert.True(gc.R = gc.G AndAlso gc.G = gc.B)
        ' The gray value must be within 2 of 0.3 R + 0.59 G + 0.11 B, and all three channels must
        ' be equal.
        Assert.InRange(CInt(gc.R), CInt(0.3 * c.R + 0.59 * c.G + 0.11 * c.B) - 2, CInt(0.3 * c.R + 0.59 * c.G + 0.11 * c.B) + 2)
    End Sub

    <Fact>
    Public Sub ComboListAndTextboxEditItems()
        Dim cb As New System.Windows.Forms.ComboBox, lb As New System.Windows.Forms.ListBox With {.SelectionMode = SelectionMode.MultiExtended}, tb As New TextBox
        Using f = Shown(cb, lb, tb)
            ' AddItem without text adds cb.Text, and a second "a" is not added, which leaves a, b
            ' and c.
            cb.Text = "a" : R.ComboBox.AddItem(cb) : R.ComboBox.AddItem(cb) : R.ComboBox.AddItem(cb, "b") : R.ComboBox.AddItem(cb, "c")
            Assert.Equal({"a", "b", "c"}, cb.Items.Cast(Of String)())
            ' Deleting an item that is not selected keeps the selection on "c".
            cb.SelectedIndex = 2 : R.ComboBox.DelItem(cb, "a")
            Assert.Equal("c", cb.SelectedItem)
            ' DelItem without an item removes the selected one, "c".
            R.ComboBox.DelItem(cb)
            Assert.Equal({"b"}, cb.Items.Cast(Of String)())
            ' InsertValue replaces 2 characters from index 1, so "abcd" becomes "a" & "XY" & "d".
            cb.Text = "abcd" : R.ComboBox.InsertValue(cb, "XY", 1, 2)
            Assert.Equal("aXYd", cb.Text)

            ' AddSingleItem skips a value already in the list, so the second "2" is not added.
            For Each v In {"1", "2", "3", "2"} : R.ListBox.AddSingleItem(lb, v) : Next
            ' Index -3 puts "0" at the front, and index 2 then inserts the WPListItem before "2";
            ' the item prints as its Value.
            R.ListBox.AddSingleItem(lb, "0", -3)
            Dim item As New R.ListBasics.WPListItem With {.Value = "w"}
            R.ListBox.AddSingleItem(lb, item, 2)
            Dim items = Function() String.Join(" ", lb.Items.Cast(Of Object))
            Assert.Equal("0 1 w 2 3", items())
            ' one item a move: Mono's ListBox keeps a selection at its index when items are inserted or removed
            lb.SetSelected(2, True) : R.ListBox.MoveUp(lb)
            Assert.Equal("0 w 1 2 3", items())
            lb.ClearSelected() : lb.SetSelected(3, True) : R.ListBox.MoveDn(lb)
            Assert.Equal("0 w 1 3 2", items())
            ' -2 deletes all selected items, here "w" at index 1 and "2" at index 4.
            lb.ClearSelected() : lb.SetSelected(1, True) : lb.SetSelected(4, True) : R.ListBox.DelItem(lb, -2)
            Assert.Equal("0 1 3", items())
            ' Deleting by text removes "1", and index 9 lies outside the list and changes nothing.
            R.ListBox.DelItem(lb, "1") : R.ListBox.DelItem(lb, 9)
            Assert.Equal("0", items())

            ' The selection "ell" is replaced by "i", and the caret lands after it: 1 + 1 = 2.
            tb.Text = "hello" : tb.Select(1, 3) : R.Textbox.InsertValue(tb, "i")
            Assert.Equal("hio", tb.Text) : Assert.Equal(2, tb.SelectionStart)
        End Using
    End Sub

    <Fact>
    Public Sub GridRowsMoveAndDelete()
        Dim dgv As New System.Windows.Forms.DataGridView With {.AllowUserToAddRows = False, .SelectionMode = DataGridViewSelectionMode.FullRowSelect}
        dgv.Columns.Add("c", "c")
        Using f = Shown(dgv)
            For Each v In {"a", "b", "c", "d"} : dgv.Rows.Add(v) : Next
            Dim vals = Function() dgv.Rows.Cast(Of DataGridViewRow).Select(Function(r) CStr(r.Cells(0).Value)).ToArray()
            dgv.CurrentCell = dgv.Rows(2).Cells(0)
            ' MoveUp and MoveDn move the current row and follow it: "c" goes from index 2 to 1,
            ' and then two steps down to 3.
            R.DataGridView.MoveUp(dgv)
            Assert.Equal({"a", "c", "b", "d"}, vals())
            R.DataGridView.MoveDn(dgv) : R.DataGridView.MoveDn(dgv)
            Assert.Equal({"a", "b", "d", "c"}, vals())
            ' -1 deletes the current row ("c") and 0 deletes row 0 ("a"), each returning True.
            Assert.True(R.DataGridView.DelItem(dgv, -1))
            Assert.True(R.DataGridView.DelItem(dgv, 0))
            Assert.Equal({"b", "d"}, vals())
            dgv.AllowUserToAddRows = True : dgv.Rows(0).Selected = True : dgv.Rows(1).Selected = True
            ' -2 deletes the selected rows; the new-row line that AllowUserToAddRows adds remains,
            ' and its cell value is Nothing.
            Assert.True(R.DataGridView.DelItem(dgv, -2))
            Assert.Equal({Nothing}, vals())
        End Using
    End Sub

    <Fact>
    Public Sub TreeSortsByTextBothWays()
        Dim tv As New System.Windows.Forms.TreeView
        tv.Nodes.Add("b").Nodes.AddRange({New TreeNode("y"), New TreeNode("X")})
        tv.Nodes.Add("A") : tv.Nodes.Add("c")
        Using f = Shown(tv)
            ' The sort ignores case and also orders child nodes, so "X" comes before "y" under
            ' "b".
            R.TreeView.SortByText(tv)
            Assert.Equal("A b c", String.Join(" ", tv.Nodes.Cast(Of TreeNode).Select(Function(n) n.Text)))
            Assert.Equal("X", tv.Nodes(1).Nodes(0).Text)
            ' With False the children are not sorted, so "X" stays first under "b" while the top
            ' level is sorted descending.
            R.TreeView.SortByText(tv, False, RenraRia.Enums.SortDirection.Dsc)
            Assert.Equal("c b A", String.Join(" ", tv.Nodes.Cast(Of TreeNode).Select(Function(n) n.Text)))
            Assert.Equal("X", tv.Nodes(1).Nodes(0).Text)
            ' Sorting a single node orders only its children, here descending: "y" and then "X".
            R.TreeView.SortByText(tv.Nodes(1), , RenraRia.Enums.SortDirection.Dsc)
            Assert.Equal("y", tv.Nodes(1).Nodes(0).Text)
        End Using
    End Sub

    ''' <summary>
    ''' The header is the Int32 size 0x4C, a zeroed 16-byte class ID, the Int32 flags and 52 zero
    ''' bytes: 4 + 16 + 4 + 52 = 76 = 0x4C.
    ''' </summary>
    Private Shared Function Lnk(file As String, flags As Integer, ParamArray parts()() As Byte) As String
        Using w As New BinaryWriter(IO.File.Create(file))
            w.Write(&H4C) : w.Write(New Byte(15) {}) : w.Write(flags) : w.Write(New Byte(51) {})
            For Each p In parts : w.Write(p) : Next
        End Using
        Return file
    End Function

    Private Shared Function Bytes(ParamArray v() As Object) As Byte()
        ' A string becomes a 16-bit character count followed by UTF-16 text; any other value
        ' becomes an Int32.
        Return v.SelectMany(Function(o) If(TypeOf o Is String, BitConverter.GetBytes(CShort(Len(o))).Concat(Text.Encoding.Unicode.GetBytes(CStr(o))), BitConverter.GetBytes(CInt(o)))).ToArray()
    End Function

    <Fact>
    Public Sub DragBoxesAndDroppedFilesWithShortcuts()
        Dim lv As New ListView, tv As New System.Windows.Forms.TreeView With {.Top = 100}
        lv.Items.Add("one") : tv.Nodes.Add("n")
        Using f = Shown(lv, tv)
            ' The expected drag box is DragSize wide and high and is centred on the mouse point.
            Dim ds = SystemInformation.DragSize, at = lv.Items(0).Bounds.Location + New Size(2, 2)
            Dim box = Function(p As Point) New Rectangle(CInt(p.X - ds.Width / 2), CInt(p.Y - ds.Height / 2), ds.Width, ds.Height)
            Dim ev = Function(p As Point) New MouseEventArgs(MouseButtons.Left, 1, p.X, p.Y, 0)
            ' Without a selected item, the list view gives no drag box.
            Assert.Equal(Rectangle.Empty, R.DragDrop.GetDragBoxFromMouseDown(lv, ev(at)))
            lv.Items(0).Selected = True
            Assert.Equal(box(at), R.DragDrop.GetDragBoxFromMouseDown(lv, ev(at)))
            at = tv.Nodes(0).Bounds.Location + New Size(2, 2)
            Assert.Equal(box(at), R.DragDrop.GetDragBoxFromMouseDown(tv, ev(at)))
            ' A point outside the tree's node gives Rectangle.Empty.
            Assert.Equal(Rectangle.Empty, R.DragDrop.GetDragBoxFromMouseDown(tv, ev(New Point(2, 90))))
        End Using

        Dim dir = NewFolder(), target = IO.Path.Combine(dir, "t.txt")
        File.WriteAllText(target, "")
        ' LinkTargetIDList (skipped), LinkInfo: LocalBasePath & CommonPathSuffix (ANSI)
        Dim ansi = Text.Encoding.ASCII.GetBytes(dir & IO.Path.DirectorySeparatorChar & vbNullChar & "t.txt" & vbNullChar)
        ' The LinkInfo holds its size, the header size 0x1C, flags 1, a VolumeID offset of 0, the
        ' LocalBasePath at 0x1C, a network offset of 0, and the suffix offset. The path plus
        ' separator plus NUL takes dir.Length + 2 bytes, so the suffix starts at 0x1C + dir.Length
        ' + 2.
        Dim info = Bytes(&H1C + ansi.Length, &H1C, 1, 0, &H1C, 0, &H1D + dir.Length + 1).Concat(ansi).ToArray()
        ' Flags 3 mark an ID list and a LinkInfo; the ID list (size 6, one 4-byte item, a zero
        ' terminator) is skipped by its size.
        Dim l1 = Lnk(IO.Path.Combine(dir, "a.lnk"), 3, New Byte() {6, 0, 4, 0, 9, 9, 0, 0}, info)
        ' no LinkInfo: NAME_STRING then RELATIVE_PATH, Unicode
        Dim l2 = Lnk(IO.Path.Combine(dir, "b.lnk"), &H8C, Bytes("nm", "t.txt"))
        Dim drop = Function(d As DataObject) R.DragDrop.DragFiles(New DragEventArgs(d, 0, 0, 0, DragDropEffects.All, DragDropEffects.None))
        ' Both shortcuts resolve to the target, a plain file is kept, and a missing .lnk passes
        ' through as given.
        Assert.Equal({target, target, target, "gone.lnk"}, drop(New DataObject(DataFormats.FileDrop, {l1, l2, target, "gone.lnk"})))
        ' Dropped text is split into lines: "x" is kept as it is, and the shortcut is resolved.
        Assert.Equal({"x", target}, drop(New DataObject("x" & vbCrLf & l1)))
    End Sub

    <Fact>
    Public Sub StyleSetsAndGetsProtectedStyles()
        Dim b As New Button
        Using f = Shown(b)
            Dim s As New Style(b)
            ' The instance and shared forms read and write the same protected control style.
            s.SetStyle(ControlStyles.UserPaint, False)
            Assert.False(s.GetStyle(ControlStyles.UserPaint, True))
            Assert.False(Style.GetStyle(b, ControlStyles.UserPaint))
            Style.SetStyle(b, ControlStyles.UserPaint, True)
            Assert.True(s.GetStyle(ControlStyles.UserPaint, True))
        End Using
    End Sub

    <Fact>
    Public Sub ControlTreeIsListedAndDeclared()
        Dim sc As New SplitContainer With {.Name = "sc"}
        sc.Panel1.Controls.Add(New Button With {.Name = "ok"}) : sc.Panel2.Controls.Add(New Button With {.Name = "ok"})
        Using f = Shown(sc)
            ' ListControls indents each level by one space and shows the SplitContainer's panels
            ' as "(panel1" and "(panel2".
            Dim list = "f" & vbCrLf & " sc" & vbCrLf & "  (panel1" & vbCrLf & "   ok" & vbCrLf & "  (panel2" & vbCrLf & "   ok"
            Assert.Equal(list, ListControls(f))
            Assert.StartsWith("Friend WithEvents f As ", CreateVariableDefinitionFromControls(f))
            Assert.Contains(vbCrLf & " Friend WithEvents sc As ", CreateVariableDefinitionFromControls(f))
            Assert.Contains("   Me.ok = Nothing", CreateVariableDefinitionFromControls(f, , , ToDo.Aufheben))
            ListControlsToClipboard(f)
            Assert.Equal(list, Clipboard.GetText())
            ListDefinitionsFromControlsToClipboard(f, , ToDo.Zuweisung)
            Assert.StartsWith("Me.f = ", Clipboard.GetText())
        End Using
    End Sub

    <Fact>
    Public Sub FacePathCutsTheCorners()
        ' For a 30 by 40 rectangle at (10, 20), the right edge is at 10 + 30 - 1 = 39 and the
        ' bottom at 20 + 40 - 1 = 59, and each corner is cut by one pixel, which gives 12 points.
        Dim pts = R.Drawing.FacePath.CalculateStandardFacePath(New Rectangle(10, 20, 30, 40)).PathPoints
        Assert.Equal(12, pts.Length)
        Assert.Equal(New PointF(11, 20), pts(0)) : Assert.Equal(New PointF(38, 20), pts(1))
        Assert.Equal(New PointF(39, 21), pts(3)) : Assert.Equal(New PointF(39, 58), pts(4))
        Assert.Equal(New PointF(11, 59), pts(7)) : Assert.Equal(New PointF(10, 21), pts(10))
    End Sub
End Class
