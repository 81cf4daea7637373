' Stand-in for the Direct3D device, not to be had here: it keeps what it is handed and draws only
' the triangles' edges, in the texture's first pixel's colour; no shading, depth test or culling.
Namespace Direct3D

    Public Structure Light
        Public Position As Vector3, Diffuse As Color, Range As Single, Enabled As Boolean
    End Structure

    Public Class Device

        Public World, View As Matrix4x4
        Public Ambient As Color
        Public Lights(7) As Light
        Public Texture As Bitmap
        Private Ziel As PictureBox, Bild As Bitmap, G As Graphics

        Public Sub New(Ziel As PictureBox)
            Me.Ziel = Ziel
            Bild = New Bitmap(Ziel.ClientSize.Width, Ziel.ClientSize.Height)
            G = Graphics.FromImage(Bild)
        End Sub

        Public Sub Clear(Farbe As Color)
            G.Clear(Farbe)
        End Sub

        ' A triangle list.
        Public Sub DrawTriangles(Ecken() As Vector3)
            Dim M = World * View
            Dim P = Ecken.Select(Function(E) Vector3.Transform(E, M)).ToArray
            Using Stift As New Pen(Texture.GetPixel(0, 0))
                For i = 0 To P.Length - 3 Step 3
                    For k = 0 To 2
                        Linie(Stift, P(i + k), P(i + (k + 1) Mod 3))
                    Next
                Next
            End Using
        End Sub

        ' A and B seen from the camera, cut at the near plane z = 0.1.
        Private Sub Linie(Stift As Pen, A As Vector3, B As Vector3)
            If A.Z < 0.1 AndAlso B.Z < 0.1 Then Return
            If A.Z < 0.1 Then A = Vector3.Lerp(A, B, (0.1 - A.Z) / (B.Z - A.Z))
            If B.Z < 0.1 Then B = Vector3.Lerp(B, A, (0.1 - B.Z) / (A.Z - B.Z))
            G.DrawLine(Stift, Punkt(A), Punkt(B))
        End Sub

        ' Perspective with a 45° field of view.
        Private Function Punkt(P As Vector3) As PointF
            Dim F = Bild.Height / 2 / Math.Tan(Math.PI / 8)
            Return New PointF(Bild.Width / 2 + F * P.X / P.Z, Bild.Height / 2 - F * P.Y / P.Z)
        End Function

        Public Sub DrawText(X As Integer, Y As Integer, Text As String, Transparent As Boolean)
            If Not Transparent Then G.FillRectangle(Brushes.Black, New RectangleF(New PointF(X, Y), G.MeasureString(Text, SystemFonts.DefaultFont)))
            G.DrawString(Text, SystemFonts.DefaultFont, Brushes.White, X, Y)
        End Sub

        Public Sub Present()
            Ziel.Image = Bild
            Ziel.Refresh()
        End Sub

        Public Sub Dispose()
            G.Dispose()
        End Sub

    End Class

End Namespace
