' Check box that turns on anti-aliased text rendering before the base control paints.
Imports System.Windows.Forms

Public Class CheckBoxEx
    Inherits CheckBox

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        e.Graphics.TextRenderingHint = System.Drawing.Text.TextRenderingHint.AntiAlias
        MyBase.OnPaint(e)
    End Sub
End Class
