Imports System.Reflection

' Each test goes the way a user does: the host's main window, InitPlugin, a click on
' Draw > Numeric polyline, then an answer to each prompt and point pick from a timer.
Public Class NumLinesTests
    Private ReadOnly prompts As New List(Of String)

    Shared Sub New()
        Application.SetUnhandledExceptionMode(UnhandledExceptionMode.ThrowException)
    End Sub

    ' Answers in order: a command typed into the prompt, Nothing for its Cancel button, and while a
    ' point is picked "click x,y" (a left click on that drawing point) or "escape" (the Escape key).
    ' A drawing that asks for more than the answers fails the test instead of waiting.
    ' Returns what the active layer holds at the end; the marker point must never stay.
    Private Function Draw(ParamArray answers As String()) As List(Of Entity)
        Dim ui As New CamBamUI
        NumLinesPlugin.InitPlugin(ui)
        ui.Show()
        Dim left As New Queue(Of String)(answers)
        Dim timer As New Timer With {.Interval = 20}
        AddHandler timer.Tick,
            Sub()
                If left.Count = 0 Then Throw New InvalidOperationException("The drawing goes on after the last answer.")
                Dim answer = left.Dequeue()
                Dim prompt = Application.OpenForms.OfType(Of PromptDialog).FirstOrDefault(Function(f) f.Visible AndAlso f.DialogResult = DialogResult.None)
                If prompt IsNot Nothing Then
                    prompts.Add(prompt.ValueDescription.Text)
                    ' Cancel is pressed with "9,9" typed, which must not count.
                    prompt.TextValue.Text = If(answer, "9,9")
                    prompt.DialogResult = If(answer Is Nothing, DialogResult.Cancel, DialogResult.OK)
                ElseIf answer IsNot Nothing AndAlso answer.StartsWith("click ") Then
                    Dim xy = answer.Substring(6).Split(","c)
                    Dim at = ui.ActiveView.ToScreen(CDbl(xy(0)), CDbl(xy(1)))
                    Send(ui.ActiveView, "OnMouseDown", New MouseEventArgs(MouseButtons.Left, 1, at.X, at.Y, 0))
                Else
                    Send(ui, "OnKeyDown", New KeyEventArgs(Keys.Escape))
                End If
            End Sub
        timer.Start()
        ui.Menus.mnuDraw.DropDownItems.OfType(Of ToolStripMenuItem).Single(Function(i) i.Text = "Numeric polyline").PerformClick()
        timer.Dispose()
        ui.Close()
        Dim entities = ui.ActiveView.CADFile.ActiveLayer.Entities
        Assert.Empty(entities.OfType(Of PointList))
        Return entities
    End Function

    ' Input as the window system hands it on to a control.
    Private Shared Sub Send(target As Control, handler As String, e As EventArgs)
        GetType(Control).GetMethod(handler, BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(target, {e})
    End Sub

    ' The one polyline drawn, as "(x,y) (x,y) ...", with "closed" in front when it is.
    Private Shared Function Line(entities As List(Of Entity)) As String
        Dim drawn = DirectCast(Assert.Single(entities), Polyline)
        Return If(drawn.Closed, "closed ", "") & String.Join(" ", drawn.Points.Select(Function(p) $"({Math.Round(p.Point.X, 9)},{Math.Round(p.Point.Y, 9)})"))
    End Function

    Private Shared Function Last(x As Double, y As Double) As String
        Return $"Last X = {x}{vbNewLine}Last Y = {y}"
    End Function

    <Fact>
    Public Sub DrawMenuItemStartsADrawingFromTheOrigin()
        Assert.Equal("(3,3) (4,4)", Line(Draw("3,3", "4,4", Nothing)))
        prompts.Clear()
        Assert.Empty(Draw(""))
        Assert.Equal({Last(0, 0)}, prompts)
    End Sub

    <Fact>
    Public Sub AbsolutePointsTakeCommaOrSemicolon()
        Assert.Equal("(1,2) (3,4) (-5,0.5)", Line(Draw("1,2", " 3;4 ", "-5,0.5", Nothing)))
        Assert.Equal({Last(0, 0), Last(1, 2), Last(3, 4), Last(-5, 0.5)}, prompts)
    End Sub

    <Fact>
    Public Sub AtMakesOnlyItsOwnPointRelative()
        Assert.Equal("(1,1) (3,4) (2,4) (5,5)", Line(Draw("1,1", "@2,3", "@-1,0", "5,5", Nothing)))
    End Sub

    <Fact>
    Public Sub PolarPointsStartFromTheLastPoint()
        Assert.Equal("(1,1) (1,3) (4,3)", Line(Draw("1,1", "2<90", "@3<0", Nothing)))
    End Sub

    <Fact>
    Public Sub StarTakesTheLastCoordinateOrZeroAfterAt()
        Assert.Equal("(2,5) (2,7) (9,7) (9,8) (12,8)", Line(Draw("2,5", "*,7", "9,*", "@*,1", "@3,*", Nothing)))
    End Sub

    <Fact>
    Public Sub RemoveTakesTheLastVertexAndGoesOnFromTheNewLast()
        Assert.Equal("(0,0) (4,1) (4,3)", Line(Draw("0,0", "4,1", "9,9", "R", "@0,2", Nothing)))
        Assert.Equal(Last(4, 1), prompts(4))
        ' With no vertex left the origin is the next start; R on an empty line adds nothing.
        Assert.Equal("(1,1) (3,1)", Line(Draw("R", "5,5", "R", "@1,1", "2<0", Nothing)))
    End Sub

    <Fact>
    Public Sub CloseClosesTheLineAndEndsTheDrawing()
        Assert.Equal("closed (0,0) (10,0) (10,5) (10,10)", Line(Draw("0,0", "10;0", "@0,5", "5<90", "C")))
    End Sub

    <Fact>
    Public Sub MouseClickGivesTheVertexAndEscapeEndsTheDrawing()
        Assert.Equal("(0,0) (7,3) (12,3)", Line(Draw("0,0", "M", "click 7,3", "@5,0", Nothing)))
        Assert.Equal(Last(7, 3), prompts(2))
        Assert.Equal("(1,1) (2,2)", Line(Draw("1,1", "2,2", "m", "escape", "3,3")))
        Assert.Empty(Draw("1,1", "M", "escape"))
    End Sub

    <Fact>
    Public Sub CancelEmptyOrRefusedInputEndsTheDrawing()
        Assert.Empty(Draw("3,3", Nothing))
        Assert.Equal("(1,1) (2,2)", Line(Draw("1,1", "2,2", "", "3,3")))
        Assert.Equal("(1,1) (2,2)", Line(Draw("1,1", "2,2", "5", "3,3")))
        Assert.Equal("(1,1) (2,2)", Line(Draw("1,1", "2,2", "a,1", "3,3")))
    End Sub
End Class
