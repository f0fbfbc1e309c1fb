''' <summary>
''' Keeps every control's bounds and font size as they were when FindAllControls ran, and scales
''' them with the form's client size.
''' </summary>
Public Class Resizer
    Private formSize As Size
    Private ReadOnly original As New Dictionary(Of Control, KeyValuePair(Of Rectangle, Single))

    Public Sub FindAllControls(form As Form)
        formSize = form.ClientSize
        Record(form)
    End Sub

    Private Sub Record(parent As Control)
        For Each ctl As Control In parent.Controls
            original(ctl) = New KeyValuePair(Of Rectangle, Single)(ctl.Bounds, ctl.Font.Size)
            Record(ctl)
        Next
    End Sub

    Public Sub ResizeAllControls(form As Form)
        Dim x As Single = form.ClientSize.Width / formSize.Width
        Dim y As Single = form.ClientSize.Height / formSize.Height
        For Each ctl In original
            Dim r = ctl.Value.Key
            ctl.Key.Bounds = New Rectangle(CInt(r.X * x), CInt(r.Y * y), CInt(r.Width * x), CInt(r.Height * y))
            ctl.Key.Font = New Font(ctl.Key.Font.FontFamily, ctl.Value.Value * Math.Min(x, y), ctl.Key.Font.Style)
        Next
    End Sub
End Class
