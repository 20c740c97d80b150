Imports CamBam.CAD
Imports CamBam.Geom
Imports CamBam.UI
Imports CamBam.Util
Imports System.Windows.Forms

Public Class NumLinesPlugin
    Public Shared Sub InitPlugin(ByRef ui As CamBamUI)
        'add a menu item
        Dim mi = New ToolStripMenuItem
        mi.Text = "Numeric polyline"
        AddHandler mi.Click, AddressOf plugin_clicked
        'add a menu item to the Draw menu
        ui.Menus.mnuDraw.DropDownItems.Add(mi)
    End Sub
    Public Shared Sub plugin_clicked(ByVal sender As System.Object, ByVal e As System.EventArgs)
        NumLines.NumLineMain()
    End Sub
End Class


Public Class NumLines

    'Explanation of the plugin code

    'In this plugin, we want that the user can manually add a polyline, by typing commands 
    'instead of using the mouse.

    'The command to draw a polyline uses an @ symbol to switch from absolute to relative mode 
    'for the next point. In the absolute mode, the coordinates typed are
    'used directly with an absolute reference to an origin, while in the relative mode, 
    'the coordinates typed are added to the last point drawn to define a relative reference.
    'Polar coordinates always use the current point as the origin.

    'For this reason, the plugin has to work with two current points. The current_pt is the 
    'point that will be drawn, and the previous_pt is the origin for both relative and polar reference

    'cmd_string = 1,3 (or 1;3, asks coordinates x and y) or
    'cmd_string = M (asks that the user click a point with the mouse ) or
    'cmd_string = 3<30 (asks coordinates in polar mode, length 3 and angle 30 degree ) or
    'cmd_string = R (removes the last point from the drawing and the previous_pt is set with
    '               the value of the new last point) or
    'cmd_string = C (closes the polyline and ends the command) or
    'cmd_string = @1,3 (relative mode, the previous_pt is used as origin)

    'An * in place of a value takes the coordinate of the last point in absolute mode
    'and 0 in relative mode (*,3).

    Private Shared cmd_string As String
    Private Shared current_pt, previous_pt As Point2F
    Private Shared lgt, ang As Double
    Private Shared absolute, canceled, finished, removed, FirstPoint As Boolean

        Public Shared Sub NumLineMain()
            Dim pline As Polyline
            Dim pt_list As PointList
            Dim goOn As Boolean
            Dim prompt_string, s_last As String
            goOn = True
            s_last = TextTranslation.Translate("Last")
            ' These fields are shared and keep their values between runs, so every run starts from
            ' absolute mode at origin 0,0.
            absolute = True
            previous_pt.X = 0
            previous_pt.Y = 0
            current_pt.X = 0
            current_pt.Y = 0
            FirstPoint = True
            removed = False
            cmd_string = ""

            ' The undo point is recorded before anything is added, so one undo removes the marker
            ' and the line.
            CamBamUI.MainUI.UndoBuffer.AddUndoPoint("NumLine")
            CamBamUI.MainUI.UndoBuffer.Add(CamBamUI.MainUI.ActiveView.CADFile.ActiveLayer.Entities)
            pt_list = New PointList()
            ' This seed point keeps index 0 present for the first UpdatePoint call.
            pt_list.Add(0, 0, 0)
            CamBamUI.MainUI.ActiveView.CADFile.Add(pt_list)
            pline = New Polyline
            pline.Closed = False

            Do While goOn
                ' This shows previous_pt, the origin for the next relative or polar input.
                prompt_string = s_last & " X = " & previous_pt.X & vbNewLine & s_last & " Y = " & previous_pt.Y
                cmd_string = GetCommand(prompt_string)
                goOn = Str_to_Point(pline)
                If goOn Then
                    UpdatePoint(pt_list)
                    ' The polyline is added to the file only when the first point is accepted, so
                    ' an early exit leaves nothing behind.
                    If FirstPoint And Not removed Then
                        pline.Add(current_pt.X, current_pt.Y, 0)
                        CamBamUI.MainUI.ActiveView.CADFile.Add(pline)
                        FirstPoint = False
                    ElseIf Not (removed) Then
                        UpdatePolyline(pline)
                    End If
                    ' After a removal, previous_pt was already set by RemovePoint to the new last
                    ' vertex. Only an added point becomes the next origin.
                    If Not removed Then
                        previous_pt.X = current_pt.X
                        previous_pt.Y = current_pt.Y
                    Else
                        removed = False
                        UpdatePoint(pt_list)
                    End If
                End If
            Loop
            
            ' The marker only shows the last point while typing and must not stay in the drawing.
            CamBamUI.MainUI.ActiveView.CADFile.RemovePrimitive(pt_list)
            ' A polyline with fewer than two points is not a usable line, so it is removed.
            If Not (pline.Points.Count > 1) Then
                CamBamUI.MainUI.ActiveView.CADFile.RemovePrimitive(pline)
            End If
            CamBamUI.MainUI.ActiveView.UpdateViewport()
        End Sub
        Public Shared Function Str_to_Point(ByVal p As Polyline) As Boolean
            'it must return a False value to get out of the Do loop
            'only when the user wants to end the command for that line.
            Dim str_value As String
            Dim OK As Boolean
            OK = False
            ' Empty input ends the loop, just like Cancel.
            If cmd_string = "" Then
                Return False
            End If
            str_value = Trim(cmd_string)
            ' absolute is reset on every command, so "@" applies only to the point typed with it.
            If Left(str_value, 1) = "@" Then
                absolute = False
                str_value = Right(str_value, Len(str_value) - 1)
            Else
                absolute = True
            End If
            ' Only the first character is tested, so any word starting with M, R or C triggers
            ' that command.
            If Left(str_value, 1) = "m" Or Left(str_value, 1) = "M" Then
                OK = GetOnePointByMouse()
                If OK Then
                    cmd_string = ""
                    Return True
                Else
                    Return False
                End If
            ElseIf Left(str_value, 1) = "r" Or Left(str_value, 1) = "R" Then
                RemovePoint(p)
                cmd_string = ""
                Return True
            ElseIf Left(str_value, 1) = "c" Or Left(str_value, 1) = "C" Then
                ' Closing ends the command by returning False.
                p.Closed = True
                p.Update()
                cmd_string = ""
                Return False
            Else
                ' Without "," or ";" the text is treated as polar. Other text then fails and ends
                ' the drawing.
                If InStr(str_value, ",", CompareMethod.Binary) <> 0 Or InStr(str_value, ";", CompareMethod.Binary) <> 0 Then
                    OK = Convert_to_values(str_value, 1)
                    If OK Then
                        cmd_string = ""
                        Return True
                    Else
                        Return False
                    End If
                Else
                    OK = Convert_to_values(str_value, 2)
                    If OK Then
                        cmd_string = ""
                        Return True
                    Else
                        Return False
                    End If
                End If
            End If
        End Function

        Public Shared Function Convert_to_values(ByVal command As String, ByVal mode As Integer) As Boolean
            'Convert string to values assigned to the current_pt if mode = 1 , otherwise
            'lgt and ang are assigned and the current_pt is calculated if mode = 2.
            'The string can be:
            'Cartesian coordinates in absolute/relative mode (ex: 1,3)
            'or
            'Polar coordinates (ex: 3<30)
            Dim x, y As Double
            Dim val_string, ch, delim1, delim2 As String
            Dim i as Integer
            delim1 = ""
            delim2 = ""
            val_string = ""
            Select Case mode
                Case 1
                    delim1 = ","
                    delim2 = ";"
                Case 2
                    delim1 = "<"
            End Select
            ' If the delimiter never appears, i ends at Len(command), the second loop gets an
            ' empty string, and the function returns False, which ends the whole drawing. For
            ' example, "5" without "<" stops the command.
            For i = 0 To Len(command) - 1
                ch = command(i)
                If Not (ch = delim1) And Not (ch = delim2) Then
                    val_string = val_string & ch
                Else
                    If IsNumeric(val_string) Then
                        x = Val(val_string)
                        Exit For
                    ElseIf val_string = "*" Then
                        If absolute = True Then
                            x = previous_pt.X
                            Exit For
                        Else
                            x = 0
                            Exit For
                        End If
                   Else
                        Return False
                    End If
                End If
            Next
            
            val_string = ""
            ' The second value is everything after the first delimiter. For example, "3<30" gives
            ' x = 3 and y = 30.
            For j As Integer = i + 1 To Len(command) - 1
                ch = command(j)
                val_string = val_string & ch
            Next
            If IsNumeric(val_string) Then
                y = Val(val_string)
            ElseIf val_string = "*" Then
                If absolute = True Then
                    y = previous_pt.Y
                Else
                    y = 0
                End If
            Else
                Return False
            End If
            Select Case mode
                Case 1 'convert from cartesian coordinates
                    If absolute = True Then
                        current_pt.X = x
                        current_pt.Y = y
                    Else
                        current_pt.X = x + previous_pt.X
                        current_pt.Y = y + previous_pt.Y
                    End If
                Case 2 'convert from polar coordinates
                    lgt = x
                    ang = y
                    PointFromLenAng()
            End Select
            Return True
        End Function
        Public Shared Sub UpdatePoint(ByRef pl As PointList)
            ' The marker list must hold exactly one point. Index 0 is dropped and the new position
            ' appended, which works only because NumLineMain seeds it with one point.
            pl.Points.RemoveAt(0)
            pl.Points.Add(current_pt.X, current_pt.Y)
            pl.Update()
            CamBamUI.MainUI.ActiveView.RefreshView()
        End Sub
        Public Shared Sub UpdatePolyline(ByRef p As Polyline)
            p.Add(current_pt.X, current_pt.Y, 0)
            p.Update()
            CamBamUI.MainUI.ActiveView.RefreshView()
        End Sub
        Public Shared Sub RemovePoint(ByRef p As Polyline)
            ' On an empty polyline nothing is removed, but removed is still set.
            If p.Points.Count > 0 Then
                p.Points.RemoveAt(p.Points.Count - 1)
                p.Update()
                CamBamUI.MainUI.ActiveView.RefreshView()
                If p.Points.Count >= 1 Then
                    ' The next relative or polar input continues from the new last vertex. With no
                    ' vertices left, it falls back to the origin.
                    previous_pt.X = p.Points(p.Points.Count - 1).Point.X
                    previous_pt.Y = p.Points(p.Points.Count - 1).Point.Y
                Else
                    previous_pt.X = 0
                    previous_pt.Y = 0
                End If
                If p.Points.Count = 0 Then
                    current_pt.X = 0
                    current_pt.Y = 0
                Else
                    current_pt.X = p.Points(p.Points.Count - 1).Point.X
                    current_pt.Y = p.Points(p.Points.Count - 1).Point.Y
                End If
            End If
            removed = True
        End Sub

        Public Shared Sub PointFromLenAng()
            Dim dx, dy As Double
            ' ang is converted to radians in place. For example, 3<30 from (0,0) gives dx = 3·cos
            ' 30° ≈ 2.598 and dy = 3·sin 30° = 1.5. The origin is always previous_pt, whether or
            ' not "@" was typed.
            ang = ang * System.Math.PI / 180
            dx = lgt * System.Math.Cos(ang)
            dy = lgt * System.Math.Sin(ang)
            current_pt.X = previous_pt.X + dx
            current_pt.Y = previous_pt.Y + dy
        End Sub

        Public Shared Function GetOnePointByMouse() As Boolean
            finished = False
            canceled = False
            Dim em As CamBam.CAD.PointSelectEditMode = New PointSelectEditMode(CamBamUI.MainUI.ActiveView)

            em.DefaultValue = VariantType.Null
            em.Prompt = "Click a point"

            AddHandler em.OnReturnOK, AddressOf point_clicked
            AddHandler em.OnReturnCancel, AddressOf point_canceled
            CamBamUI.MainUI.ActiveView.SetEditMode(em)
            CamBamUI.MainUI.ActiveView.RepaintEditMode()
            ' DoEvents keeps the view responsive while waiting. The loop exits only when
            ' point_clicked or point_canceled sets finished.
            Do While finished = False
                System.Windows.Forms.Application.DoEvents()
            Loop
            ' The handlers are detached once either event has fired.
            RemoveHandler em.OnReturnOK, AddressOf point_clicked
            RemoveHandler em.OnReturnCancel, AddressOf point_canceled
            ' A cancelled pick returns False, and through Str_to_Point this ends the whole
            ' polyline, not just this point.
            If Not canceled Then
                Return True
            Else
                Return False
            End If
        End Function
        Public Shared Sub point_clicked(ByVal sender As Object, ByVal e As EventArgs)
            ' ReturnValue is read late-bound from the edit mode. Z is dropped because the polyline
            ' is drawn at Z = 0.
            Dim pt As Point3F = sender.ReturnValue
            current_pt.X = pt.X
            current_pt.Y = pt.Y
            finished = True
        End Sub
        Public Shared Sub point_canceled(ByVal sender As Object, ByVal e As EventArgs)
            canceled = True
            finished = True
        End Sub
        Public Shared Function GetCommand(ByVal info As String) As String
            Using newPromptDialog As New PromptDialog

                newPromptDialog.TextValue.Text = ""
                newPromptDialog.PromptLabel.Text = TextTranslation.Translate("Command: ")
                newPromptDialog.ValueDescription.Text = info

                ' The empty string makes Str_to_Point return False, so Cancel ends the drawing.
                If newPromptDialog.ShowDialog = DialogResult.Cancel Then 'dialog cancel button clicked 
                    Return "" ' in case the user wants to give up.
                End If
                Return newPromptDialog.TextValue.Text
            End Using
        End Function
    End Class
