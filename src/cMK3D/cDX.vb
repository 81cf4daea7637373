Namespace cMK3D

    ' The 3D layer behind MK3D.MYDX.
    Public Class cDX

        ''' <summary>
        ''' Camera eye in world space; BerechneCam reads it and SchaueCam moves it.
        ''' </summary>
        Public camWeltPositionX, camWeltPositionY, camWeltPositionZ As Single
        Public camWeltPositionXBackup, camWeltPositionYBackup, camWeltPositionZBackup As Single
        ''' <summary>
        ''' camRotatedX turns around the Y axis; camRotatedY tilts up or down and SchaueCam keeps it
        ''' within ±89.
        ''' </summary>
        Public camRotatedX, camRotatedY As Single      'Grad
        ''' <summary>
        ''' Filled and emptied by the WINMAIN key handlers in MK3D; SchaueCam reads it to steer.
        ''' </summary>
        Friend Tasten As New HashSet(Of Keys)          'gehaltene Tasten der WINMAIN-Form
        Private Gerät As Direct3D.Device
        ''' <summary>
        ''' These dictionaries are keyed by a number the caller chooses; creating again under the
        ''' same number replaces the old entry.
        ''' </summary>
        Private VertexBuffer As New Dictionary(Of Integer, D3DVERTEX())
        Private Texturen As New Dictionary(Of Integer, Bitmap)
        Private Meshes As New Dictionary(Of Integer, (Ecken As Vector3(), Textur As Bitmap))
        Private Lichter As New Dictionary(Of Integer, Direct3D.Light)
        ''' <summary>
        ''' Measures each frame for EndeSynchronisation.
        ''' </summary>
        Private Uhr As Stopwatch = Stopwatch.StartNew

        Public Sub Aktiviere(Bild As PictureBox)
            ' Must run before any drawing call, since every such call goes through Gerät; the
            ' device's image gets the PictureBox's client size at this moment.
            Gerät = New Direct3D.Device(Bild)
        End Sub

        Public Sub DeAktiviere()
            Gerät.Dispose()
            Gerät = Nothing
        End Sub

        ' The stand-in device has no depth buffer to clear.
        Public Sub StartSynchronisation(Löschen As Boolean, TiefeLöschen As Boolean)
            If Löschen Then Gerät.Clear(Color.Black)
        End Sub

        Public Sub EndeSynchronisation(Fps As FRAMES)
            Gerät.Present()
            Application.DoEvents()
            ' 1000 \ Fps is the frame budget: 25 gives 40 ms, so 15 ms of work sleeps 25 ms, and
            ' 50 ms of work sleeps 0 because of Math.Max.
            Threading.Thread.Sleep(Math.Max(0, 1000 \ Fps - Uhr.ElapsedMilliseconds))
            ' Restarting after the sleep makes the next measurement cover the whole of the next
            ' frame's work.
            Uhr.Restart()
        End Sub

        Public Sub TextAusgabe(X As Integer, Y As Integer, Text As String, Transparent As Boolean)
            Gerät.DrawText(X, Y, Text, Transparent)
        End Sub

        Public Sub MakePlattformRechteck(X As Single, Y As Single, Z As Single, BreiteX As Single, TiefeZ As Single, Buffer() As D3DVERTEX, Num As Integer, Umdrehen As Boolean)
            ' U along Z and V along X give normal Z × X = +Y, facing up for positive sizes;
            ' Umdrehen makes it −Y.
            Rechteck(Buffer, Num, New Vector3(X, Y, Z), New Vector3(0, 0, TiefeZ), New Vector3(BreiteX, 0, 0), Umdrehen)
        End Sub

        Public Sub MakeSeitenRechteck(X As Single, Y As Single, Z As Single, TiefeZ As Single, HöheY As Single, Buffer() As D3DVERTEX, Num As Integer, Umdrehen As Boolean)
            ' Y × Z gives +X as the normal for positive sizes.
            Rechteck(Buffer, Num, New Vector3(X, Y, Z), New Vector3(0, HöheY, 0), New Vector3(0, 0, TiefeZ), Umdrehen)
        End Sub

        Public Sub MakeBeschlagRechteck(X As Single, Y As Single, Z As Single, BreiteX As Single, HöheY As Single, Buffer() As D3DVERTEX, Num As Integer, Umdrehen As Boolean)
            ' Y × X gives −Z as the normal for positive sizes.
            Rechteck(Buffer, Num, New Vector3(X, Y, Z), New Vector3(0, HöheY, 0), New Vector3(BreiteX, 0, 0), Umdrehen)
        End Sub

        ' Two triangles from corner P along U and V, clockwise seen from the normal U × V.
        Private Sub Rechteck(Buffer() As D3DVERTEX, Num As Integer, P As Vector3, U As Vector3, V As Vector3, Umdrehen As Boolean)
            ' In a one-line If all three colon-separated statements belong to Then, so the swap is
            ' whole; it reverses the winding and negates the normal.
            If Umdrehen Then Dim T = U : U = V : V = T
            Dim N = Vector3.Normalize(Vector3.Cross(U, V))
            ' Two triangles (P, P+U, P+U+V) and (P, P+U+V, P+V) fill Buffer(Num) to Buffer(Num +
            ' 5), so the caller needs six free slots from Num.
            Dim Ecken = {P, P + U, P + U + V, P, P + U + V, P + V}
            ' P maps to (0,0), P+U to (1,0), P+U+V to (1,1) and P+V to (0,1).
            Dim TU = {0, 1, 1, 0, 1, 0}, TV = {0, 0, 1, 0, 1, 1}
            For i = 0 To 5
                Buffer(Num + i) = New D3DVERTEX With {.x = Ecken(i).X, .y = Ecken(i).Y, .z = Ecken(i).Z, .nx = N.X, .ny = N.Y, .nz = N.Z, .tu = TU(i), .tv = TV(i)}
            Next
        End Sub

        Public Sub ErstelleVertexBuffer(Nr As Integer, Anzahl As Integer)
            ' The upper bound Anzahl − 1 gives exactly Anzahl vertices.
            VertexBuffer(Nr) = New D3DVERTEX(Anzahl - 1) {}
        End Sub

        Public Sub ÜbergabeDrawPrimitive(Nr As Integer, Buffer() As D3DVERTEX, Start As Integer, Anzahl As Integer)
            ' Copies into the start of slot Nr; the slot must already exist and hold at least
            ' Anzahl vertices.
            Array.Copy(Buffer, Start, VertexBuffer(Nr), 0, Anzahl)
        End Sub

        Public Sub FreigabeVertexBuffer(Nr As Integer)
            VertexBuffer.Remove(Nr)
        End Sub

        Public Sub RenderPolygon(Nr As Integer, Start As Integer, Dreiecke As Integer)
            Gerät.World = Matrix4x4.Identity
            ' Start counts vertices and Dreiecke triangles: Start 6 with Dreiecke 2 draws vertices
            ' 6 to 11. Only positions reach the device, and the texture is whichever was set last.
            Gerät.DrawTriangles(VertexBuffer(Nr).Skip(Start).Take(Dreiecke * 3).Select(Function(E) New Vector3(E.x, E.y, E.z)).ToArray)
        End Sub

        ' Relative to App.exe.
        Private Function Pfad(Datei As String) As String
            ' Backslashes become the platform's separator, so a path such as "bmp\x.bmp" also
            ' works where "/" is the separator.
            Return Path.Combine(AppDomain.CurrentDomain.BaseDirectory, Datei.Replace("\"c, Path.DirectorySeparatorChar))
        End Function

        ' Breite and Höhe 0 keep the bitmap's size.
        Public Sub LeseTextur(Nr As Integer, Datei As String, Breite As Integer, Höhe As Integer, Transparent As Boolean)
            Dim B As New Bitmap(Pfad(Datei))
            ' Höhe matters only when Breite is positive; the bitmap is then rescaled to that size.
            If Breite > 0 Then B = New Bitmap(B, Breite, Höhe)
            If Transparent Then B.MakeTransparent(Color.Black)
            Texturen(Nr) = B
        End Sub

        Public Sub SetzeTextur(Nr As Integer)
            Gerät.Texture = Texturen(Nr)
        End Sub

        Public Sub LöscheTextur(Nr As Integer)
            Texturen.Remove(Nr)
        End Sub

        ' The Mesh block of a text .x file; a face of more than three corners becomes a fan.
        Public Sub LoadMesh(Nr As Integer, XDatei As String, BildDatei As String)
            Dim T = File.ReadAllText(Pfad(XDatei))
            ' Text is taken from the first "{" after the first "Mesh" and split into tokens, read
            ' in order: vertex count, three coordinates per vertex, face count, then for each face
            ' its corner count and vertex indices. Any tokens after that are never read.
            Dim Z As New Queue(Of String)(T.Substring(T.IndexOf("{"c, T.IndexOf("Mesh")) + 1).Split((" ;,{}" & vbCrLf & vbTab).ToCharArray, StringSplitOptions.RemoveEmptyEntries))
            Dim Punkte(Val(Z.Dequeue) - 1) As Vector3
            For k = 0 To Punkte.Length - 1
                Punkte(k) = New Vector3(Val(Z.Dequeue), Val(Z.Dequeue), Val(Z.Dequeue))
            Next
            Dim Ecken As New List(Of Vector3)
            For f = 1 To Val(Z.Dequeue)
                Dim Fläche(Val(Z.Dequeue) - 1) As Vector3
                For k = 0 To Fläche.Length - 1
                    Fläche(k) = Punkte(Val(Z.Dequeue))
                Next
                ' A quad a, b, c, d becomes (a, b, c) and (a, c, d); a face of fewer than three
                ' corners adds nothing.
                For k = 2 To Fläche.Length - 1
                    Ecken.AddRange({Fläche(0), Fläche(k - 1), Fläche(k)})
                Next
            Next
            Meshes(Nr) = (Ecken.ToArray, New Bitmap(Pfad(BildDatei)))
        End Sub

        Public Sub DrawMesh(Nr As Integer, Position As Vector3, Größe As Vector3, X As Single, Y As Single, Z As Single)
            ' With System.Numerics row vectors the product applies scaling first, then rotations
            ' about X, Y and Z in degrees, then translation.
            Gerät.World = Matrix4x4.CreateScale(Größe) * Matrix4x4.CreateRotationX(Rad(X)) * Matrix4x4.CreateRotationY(Rad(Y)) * Matrix4x4.CreateRotationZ(Rad(Z)) * Matrix4x4.CreateTranslation(Position)
            Gerät.Texture = Meshes(Nr).Textur
            Gerät.DrawTriangles(Meshes(Nr).Ecken)
        End Sub

        Public Sub FreeMesh(Nr As Integer)
            Meshes.Remove(Nr)
        End Sub

        Public Function MakeVector(X As Single, Y As Single, Z As Single) As Vector3
            Return New Vector3(X, Y, Z)
        End Function

        Public Sub SetzeAllgemeinesLicht(Farbe As Color)
            Gerät.Ambient = Farbe
        End Sub

        Public Sub ErstellePointLicht(Nr As Integer, X As Single, Y As Single, Z As Single, Farbe As Color, Reichweite As Single)
            ' The light takes effect only once SetzeLicht copies it into a device slot; Enabled
            ' starts False, so SetzeLichtSchalter must switch it on.
            Lichter(Nr) = New Direct3D.Light With {.Position = New Vector3(X, Y, Z), .Diffuse = Farbe, .Range = Reichweite}
        End Sub

        Public Sub SetzeLicht(Nr As Integer, Index As Integer)
            ' Light is a structure, so the slot gets a copy, and a later ErstellePointLicht under
            ' the same Nr leaves the slot unchanged.
            Gerät.Lights(Index) = Lichter(Nr)
        End Sub

        Public Sub SetzeLichtSchalter(Index As Integer, An As Boolean)
            Gerät.Lights(Index).Enabled = An
        End Sub

        Public Sub FreigabeLicht(Nr As Integer)
            Lichter.Remove(Nr)
        End Sub

        Private Function Rad(Grad As Single) As Single
            Return Grad * Math.PI / 180
        End Function

        ' 90, 0 looks along +Z.
        Private Function Blick(X As Single, Y As Single) As Vector3
            ' Always a unit vector, since cos²Y·(cos²X + sin²X) + sin²Y = 1; X 0 with Y 0 gives
            ' +X.
            Return New Vector3(Math.Cos(Rad(Y)) * Math.Cos(Rad(X)), Math.Sin(Rad(Y)), Math.Cos(Rad(Y)) * Math.Sin(Rad(X)))
        End Function

        Public Sub SetzeViewCam(X As Single, Y As Single)
            camRotatedX = X
            camRotatedY = Y
            BerechneCam()
        End Sub

        ' Direct3D's left-handed view is the right-handed look-at towards the mirrored target.
        Public Sub BerechneCam()
            Dim Auge As New Vector3(camWeltPositionX, camWeltPositionY, camWeltPositionZ)
            ' The up vector is +Y, so a pitch of ±90 would make the view direction parallel to it;
            ' hence SchaueCam's ±89 limit.
            Gerät.View = Matrix4x4.CreateLookAt(Auge, Auge - Blick(camRotatedX, camRotatedY), Vector3.UnitY)
        End Sub

        ' Fliegen False keeps the height.
        Public Sub SchaueCam(Schritt As Single, Winkel As Single, Fliegen As Boolean)
            ' SchaueCam only changes the fields; the view follows once BerechneCam runs.
            If Tasten.Contains(Keys.Left) Then camRotatedX += Winkel
            If Tasten.Contains(Keys.Right) Then camRotatedX -= Winkel
            If Tasten.Contains(Keys.PageUp) Then camRotatedY = Math.Min(camRotatedY + Winkel, 89)
            If Tasten.Contains(Keys.PageDown) Then camRotatedY = Math.Max(camRotatedY - Winkel, -89)
            ' The step is Schritt forward for Up, backward for Down, and nothing when both are
            ' held. With yaw 90, no tilt and Schritt 0.1, Up adds 0.1 to Z; pitch 0 makes the Y
            ' part sin 0 = 0.
            Dim Weg = Blick(camRotatedX, If(Fliegen, camRotatedY, 0)) * (If(Tasten.Contains(Keys.Up), Schritt, 0) - If(Tasten.Contains(Keys.Down), Schritt, 0))
            camWeltPositionX += Weg.X
            camWeltPositionY += Weg.Y
            camWeltPositionZ += Weg.Z
        End Sub

        ' The camera is a sphere of radius 0.5: True when it does not lie wholly inside the box.
        Public Function RaumCollision(Min As Vector3, Max As Vector3, P As Vector3) As Boolean
            ' Shrinking the box by 0.5 gives the range the centre may take; with Min −0.5 and Max
            ' 3, X may lie from 0 to 2.5, so X −0.1 is clamped to 0 and gives True.
            Return Vector3.Clamp(P, Min + New Vector3(0.5), Max - New Vector3(0.5)) <> P
        End Function

        Public Function VektorCollision(Min As Vector3, Max As Vector3, P As Vector3) As Boolean
            ' True when P lies inside the box or less than 0.5 from its surface; inside, the
            ' distance is 0.
            Return Vector3.Distance(Vector3.Clamp(P, Min, Max), P) < 0.5
        End Function

    End Class

End Namespace
