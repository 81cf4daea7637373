Namespace cMK3D

    ' The WINMAIN form with its PictureBox, and MYDX drawing into it.
    Public Class MK3D

        Public MYDX As New cDX
        Private WINMAIN As Form
        Private Bild As PictureBox
        Private IsClose As Boolean
        Private MausB As Integer

        ' MouseButtons.Left, Right and Middle shifted by 20 bits give 1, 2 and 4.
        Public Sub ShowForm()
            ' KeyPreview lets the form's own KeyDown and KeyUp handlers see keys even while the
            ' PictureBox has focus, so Tasten tracks every held key.
            WINMAIN = New Form With {.Text = "WINMAIN", .ClientSize = New Size(640, 480), .KeyPreview = True}
            Bild = New PictureBox With {.Dock = DockStyle.Fill}
            WINMAIN.Controls.Add(Bild)
            AddHandler WINMAIN.FormClosed, Sub() IsClose = True
            AddHandler WINMAIN.KeyDown, Sub(s, e) MYDX.Tasten.Add(e.KeyCode)
            AddHandler WINMAIN.KeyUp, Sub(s, e) MYDX.Tasten.Remove(e.KeyCode)
            ' Shift binds tighter than Or and Not, so each handler sets or clears just that
            ' button's bit and leaves the others; Left then Right gives 3, and releasing Left
            ' leaves 2.
            AddHandler Bild.MouseDown, Sub(s, e) MausB = MausB Or CInt(e.Button) >> 20
            AddHandler Bild.MouseUp, Sub(s, e) MausB = MausB And Not CInt(e.Button) >> 20
            ' State is reset on every show so that a close or a held key from an earlier form does
            ' not carry into this one.
            IsClose = False
            MausB = 0
            MYDX.Tasten.Clear()
            WINMAIN.Show()
        End Sub

        Public Function GetPictureBox() As PictureBox
            Return Bild
        End Function

        Public Function GetIsClose() As Boolean
            Return IsClose
        End Function

        ''' <summary>
        ''' Bit mask of held buttons: 1 left, 2 right, 4 middle.
        ''' </summary>
        Public Function GetMausB() As Integer
            Return MausB
        End Function

        Public Sub CloseForm()
            WINMAIN.Close()
        End Sub

        Public Sub UnloadForm()
            WINMAIN.Dispose()
        End Sub

        Public Function MakeColor(R As Integer, G As Integer, B As Integer) As Color
            Return Color.FromArgb(R, G, B)
        End Function

        Public Sub DoEvents()
            Application.DoEvents()
        End Sub

    End Class

End Namespace
