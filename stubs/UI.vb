' Stand-in for the host program's main window, view and prompt (CamBam.UI): only what the plug-in calls.
Imports CamBam.CAD
Imports CamBam.Geom

Namespace CamBam.UI

    ' The main window: a menu bar with Draw above the view.
    Public Class CamBamUI
        Inherits Form
        Public Shared MainUI As CamBamUI
        Public ReadOnly Menus As New MainMenus
        Public ReadOnly ActiveView As New DrawingView
        Public ReadOnly UndoBuffer As New UndoBuffer

        Public Sub New()
            MainUI = Me
            Text = "Host stand-in"
            ClientSize = New Size(800, 600)
            KeyPreview = True
            Dim bar As New MenuStrip
            bar.Items.Add(Menus.mnuDraw)
            Controls.Add(ActiveView)
            Controls.Add(bar)
            MainMenuStrip = bar
        End Sub

        ' Escape gives up a point pick in progress.
        Protected Overrides Sub OnKeyDown(e As KeyEventArgs)
            MyBase.OnKeyDown(e)
            If e.KeyCode = Keys.Escape Then ActiveView.CancelEditMode()
        End Sub
    End Class

    Public Class MainMenus
        Public ReadOnly mnuDraw As New ToolStripMenuItem("Draw")
    End Class

    ' Keeps what it is given; this stand-in has no undo command.
    Public Class UndoBuffer
        Private ReadOnly kept As New List(Of Object)

        Public Sub AddUndoPoint(name As String)
            kept.Add(name)
        End Sub

        Public Sub Add(item As Object)
            kept.Add(item)
        End Sub
    End Class

    ' The drawing's active layer at a fixed scale, Y up, with the origin near the bottom left.
    Public Class DrawingView
        Inherits Control
        Private Const PixelsPerUnit = 10, OriginOffset = 40
        Public ReadOnly CADFile As New CADFile
        Private editMode As PointSelectEditMode

        Public Sub New()
            Dock = DockStyle.Fill
            BackColor = Color.White
            DoubleBuffered = True
        End Sub

        Public Function ToScreen(x As Double, y As Double) As Point
            Return New Point(CInt(OriginOffset + x * PixelsPerUnit), CInt(Height - OriginOffset - y * PixelsPerUnit))
        End Function

        ' The view takes the keyboard so that Escape reaches the window while a point is asked for.
        Public Sub SetEditMode(mode As PointSelectEditMode)
            editMode = mode
            Focus()
        End Sub

        Public Sub RepaintEditMode()
            Invalidate()
        End Sub

        Public Sub RefreshView()
            Invalidate()
        End Sub

        Public Sub UpdateViewport()
            Invalidate()
        End Sub

        Friend Sub CancelEditMode()
            Dim mode = editMode
            If mode Is Nothing Then Return
            editMode = Nothing
            Invalidate()
            mode.ReturnCancel()
        End Sub

        ' A left click while a point is asked for gives that point in drawing units, Z = 0.
        Protected Overrides Sub OnMouseDown(e As MouseEventArgs)
            MyBase.OnMouseDown(e)
            Dim mode = editMode
            If mode Is Nothing OrElse e.Button <> MouseButtons.Left Then Return
            editMode = Nothing
            Invalidate()
            mode.ReturnOK(New Point3F((e.X - OriginOffset) / PixelsPerUnit, (Height - OriginOffset - e.Y) / PixelsPerUnit, 0))
        End Sub

        ' Polylines as lines (a closed one joined back to its start), point lists as small marks.
        Protected Overrides Sub OnPaint(e As PaintEventArgs)
            MyBase.OnPaint(e)
            For Each entity In CADFile.ActiveLayer.Entities
                If TypeOf entity Is Polyline Then
                    Dim line = DirectCast(entity, Polyline)
                    Dim corners = line.Points.Select(Function(p) ToScreen(p.Point.X, p.Point.Y)).ToArray()
                    If corners.Length > 1 AndAlso line.Closed Then
                        e.Graphics.DrawPolygon(Pens.Black, corners)
                    ElseIf corners.Length > 1 Then
                        e.Graphics.DrawLines(Pens.Black, corners)
                    End If
                Else
                    For Each p In DirectCast(entity, PointList).Points
                        Dim mark = ToScreen(p.X, p.Y)
                        e.Graphics.DrawRectangle(Pens.Red, mark.X - 3, mark.Y - 3, 6, 6)
                    Next
                End If
            Next
            If editMode IsNot Nothing Then e.Graphics.DrawString(editMode.Prompt, Font, Brushes.Blue, 4, 4)
        End Sub
    End Class

    ' The host's prompt: a line to type in, OK (Enter) and Cancel (Escape).
    Public Class PromptDialog
        Inherits Form
        Public ReadOnly PromptLabel As New Label With {.Location = New Point(10, 10), .AutoSize = True}
        Public ReadOnly ValueDescription As New Label With {.Location = New Point(10, 35), .AutoSize = True}
        Public ReadOnly TextValue As New TextBox With {.Location = New Point(10, 75), .Width = 260}

        Public Sub New()
            Dim ok As New Button With {.Text = "OK", .DialogResult = DialogResult.OK, .Location = New Point(110, 105)}
            Dim cancel As New Button With {.Text = "Cancel", .DialogResult = DialogResult.Cancel, .Location = New Point(195, 105)}
            Controls.AddRange(New Control() {PromptLabel, ValueDescription, TextValue, ok, cancel})
            AcceptButton = ok
            CancelButton = cancel
            ActiveControl = TextValue
            FormBorderStyle = FormBorderStyle.FixedDialog
            StartPosition = FormStartPosition.CenterParent
            ClientSize = New Size(280, 140)
            Text = "Prompt"
        End Sub
    End Class

End Namespace
