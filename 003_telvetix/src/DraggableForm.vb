' Moves the form by mouse drag: a press stores the cursor's offset from the form's top-left
' corner, a move keeps that offset while the drag flag is set, and a release clears the flag;
' ApplyMouseDrag sends child controls' mouse events to the same handlers.
Imports System.Windows.Forms

Public Class DraggableForm
    Inherits Form
    Private drag As Boolean
    Private mousex As Integer
    Private mousey As Integer

    Protected Overridable Sub frm_MouseUp(sender As Object, e As MouseEventArgs) Handles Me.MouseUp
        drag = False
    End Sub

    Protected Overridable Sub frm_MouseDown(sender As Object, e As MouseEventArgs) Handles Me.MouseDown
        drag = True                                                        'Sets drag to true
        ' Screen coordinates are used because e.X and e.Y are relative to the control that raised
        ' the event; e.g. Left 100 and cursor X 130 give 30, so with the cursor at 200 Left
        ' becomes 170.
        mousex = Windows.Forms.Cursor.Position.X - Me.Left         'Sets variables
        mousey = Windows.Forms.Cursor.Position.Y - Me.Top
    End Sub

    Protected Overridable Sub frm_MouseMove(sender As Object, e As MouseEventArgs) Handles Me.MouseMove
        If drag Then
            Me.Top = Windows.Forms.Cursor.Position.Y - mousey
            Me.Left = Windows.Forms.Cursor.Position.X - mousex
        End If
    End Sub

    Public Sub ApplyMouseDrag(ParamArray controls() As Control)

        For Each c As Control In controls
            AddHandler c.MouseUp, AddressOf Me.frm_MouseUp
            AddHandler c.MouseDown, AddressOf Me.frm_MouseDown
            AddHandler c.MouseMove, AddressOf Me.frm_MouseMove
        Next
    End Sub
End Class
