' Builds a closed box-shaped room from textured rectangles in one shared vertex array, then runs a
' frame loop that draws the room with a spinning player mesh and keeps the camera out of blocked
' regions. Main shows the form and calls MYMAIN. MYMAIN sets up the camera, light, textures and
' vertices, loops until a right click or a closed form ends it, then frees everything in reverse
' order. The Make routines must run in the order InitAllVertexes gives, because each one writes
' six vertices per rectangle at the running offset Num, and the render calls address those fixed
' ranges.
Option Strict On
Option Explicit On

Public Module mWinMain

    Private Weiter As Boolean   'SpielSchleife Ende
    Private MYMK3D As New cMK3D.MK3D  'Objekt für WINMAIN-Form und PictureBox
    ''' <summary>
    ''' Holds the 780 used vertices: floor 0-299, ceiling 300-599, left wall 600-659, right wall
    ''' 660-719, back wall 720-749, front wall 750-779.
    ''' </summary>
    Private ArrayBuffer(780) As cMK3D.mMK3D.D3DVERTEX    'Quadrat-Vertexes
    ''' <summary>
    ''' Write offset into ArrayBuffer. It grows by six after each rectangle and must be 0 before the
    ''' Make routines run.
    ''' </summary>
    Private Num As Integer                      'Zähler
    ''' <summary>
    ''' Rotation angle of the mesh, stepped once per frame through 0 to 360.
    ''' </summary>
    Private Dreher As Short                     'Wert der Spielfigur

    <STAThread()>
    Public Sub Main()
        MYMK3D.ShowForm()
        MYMAIN()
        ' When the loop ended by right click the form is still open, so it is closed and unloaded
        ' here.
        If Not MYMK3D.GetIsClose Then
            MYMK3D.CloseForm()
            MYMK3D.UnloadForm()
        End If
        End
    End Sub

#Region " Synchrones Vertex Array setzen "

    ''' <summary>
    ''' Lays a 5 by 10 grid of 0.5 tiles at height 0, covering X 0 to 2.5 and Z 0 to 5: 50
    ''' rectangles, 300 vertices.
    ''' </summary>
    Private Sub MakeFußBoden()

        Dim WeltX As Single
        Dim WeltZ As Single

        WeltZ = 0

        For y As Integer = 1 To 10
            WeltX = 0
            For x As Integer = 1 To 5
                MYMK3D.MYDX.MakePlattformRechteck(WeltX, 0, WeltZ, 0.5, 0.5, ArrayBuffer, Num, False)
                Num += 6
                WeltX += 0.5F
            Next x
            WeltZ += 0.5F
        Next y

    End Sub

    ''' <summary>
    ''' Same grid as the floor, raised to height 1. Opposite surfaces pass opposite values of the
    ''' last flag.
    ''' </summary>
    Private Sub MakeDecke()

        Dim WeltX As Single
        Dim WeltZ As Single

        WeltZ = 0

        For y As Integer = 1 To 10
            WeltX = 0
            For x As Integer = 1 To 5
                MYMK3D.MYDX.MakePlattformRechteck(WeltX, 1, WeltZ, 0.5, 0.5, ArrayBuffer, Num, True)
                Num += 6
                WeltX += 0.5F
            Next x
            WeltZ += 0.5F
        Next y

    End Sub

    ''' <summary>
    ''' Ten panels, 0.5 wide and 1 high, run along Z at X 0 and span the floor's full depth of 5.
    ''' </summary>
    Private Sub MakeLinkeWand()

        Dim WeltX As Single
        Dim WeltZ As Single

        WeltX = 0
        WeltZ = 0

        For y As Integer = 1 To 10
            MYMK3D.MYDX.MakeSeitenRechteck(WeltX, 0, WeltZ, 0.5, 1, ArrayBuffer, Num, False)
            Num += 6
            WeltZ += 0.5F
        Next y

    End Sub
    ''' <summary>
    ''' Mirror of the left wall at X 2.5, the far edge of the five floor tiles.
    ''' </summary>
    Private Sub MakeRechteWand()

        Dim WeltX As Single
        Dim WeltZ As Single

        WeltX = 2.5
        WeltZ = 0

        For y As Integer = 1 To 10
            MYMK3D.MYDX.MakeSeitenRechteck(WeltX, 0, WeltZ, 0.5, 1, ArrayBuffer, Num, True)
            Num += 6
            WeltZ += 0.5F
        Next y

    End Sub

    ''' <summary>
    ''' Five panels along X at Z 5 close off the end of the ten floor rows.
    ''' </summary>
    Private Sub MakeHintereWand()

        Dim WeltX As Single
        Dim WeltY As Single

        WeltX = 0
        WeltY = 0

        For y As Integer = 1 To 5
            MYMK3D.MYDX.MakeBeschlagRechteck(WeltX, WeltY, 5, 0.5, 1, ArrayBuffer, Num, False)
            Num += 6
            WeltX += 0.5F
        Next y

    End Sub
    ''' <summary>
    ''' Five panels along X at Z 0, opposite the back wall.
    ''' </summary>
    Private Sub MakeVordereWand()

        Dim WeltX As Single
        Dim WeltY As Single

        WeltX = 0
        WeltY = 0

        For y As Integer = 1 To 5
            MYMK3D.MYDX.MakeBeschlagRechteck(WeltX, WeltY, 0, 0.5, 1, ArrayBuffer, Num, True)
            Num += 6
            WeltX += 0.5F
        Next y

    End Sub

#End Region

#Region " Synchrone Bild-Rau-Texturen laden "

    ''' <summary>
    ''' Texture IDs 1 to 3 are the ones the frame loop selects and LöscheAlleSurfaces frees. Mesh 0
    ''' is drawn as the player.
    ''' </summary>
    Public Sub LeseAlleSurfaces()
        MYMK3D.MYDX.LeseTextur(1, "bmp\blatt.bmp", 0, 0, False)
        MYMK3D.MYDX.LeseTextur(2, "bmp\wolken.bmp", 0, 0, False)
        MYMK3D.MYDX.LeseTextur(3, "bmp\trocken.bmp", 0, 0, False)
        MYMK3D.MYDX.LoadMesh(0, "x\Player.x", "bmp\player.bmp")
    End Sub
    Public Sub LöscheAlleSurfaces()
        MYMK3D.MYDX.FreeMesh(0)
        MYMK3D.MYDX.LöscheTextur(1)
        MYMK3D.MYDX.LöscheTextur(2)
        MYMK3D.MYDX.LöscheTextur(3)
    End Sub

#End Region

#Region " Vertex-Arrays Anfangen/beenden "

    Public Sub InitAllVertexes()
        Num = 0
        MakeFußBoden()
        MakeDecke()
        MakeLinkeWand()
        MakeRechteWand()
        MakeHintereWand()
        MakeVordereWand()
        ' 780 equals the final Num (130 rectangles times 6), so the buffer takes exactly what the
        ' Make routines wrote.
        MYMK3D.MYDX.ErstelleVertexBuffer(0, 780)
        MYMK3D.MYDX.ÜbergabeDrawPrimitive(0, ArrayBuffer, 0, 780)
    End Sub
    Public Sub KillAllVertexes()
        Num = 0
        MYMK3D.MYDX.FreigabeVertexBuffer(0)
    End Sub

#End Region

#Region " MYMAIN "

    Private Sub MYMAIN()

        Weiter = False
        MYMK3D.MYDX.Aktiviere(MYMK3D.GetPictureBox)
        ' The camera starts at the room's centre in X (1.25 of 2.5), at half height, and 2 units
        ' in along Z. The point light sits at Z 2.5, the middle of the depth.
        MYMK3D.MYDX.camWeltPositionX = 1.25
        MYMK3D.MYDX.camWeltPositionY = 0.5
        MYMK3D.MYDX.camWeltPositionZ = 2
        MYMK3D.MYDX.camRotatedX = 90
        MYMK3D.MYDX.camRotatedY = 0
        MYMK3D.MYDX.SetzeViewCam(MYMK3D.MYDX.camRotatedX, MYMK3D.MYDX.camRotatedY)
        MYMK3D.MYDX.SetzeAllgemeinesLicht(MYMK3D.MakeColor(111, 111, 111))
        MYMK3D.MYDX.ErstellePointLicht(1, 1.25, 0.5, 2.5, MYMK3D.MakeColor(222, 222, 222), 2)

        MYMK3D.MYDX.SetzeLicht(1, 1)
        MYMK3D.MYDX.SetzeLichtSchalter(1, True)
        LeseAlleSurfaces()
        InitAllVertexes()                           'alle Vertexes erstellen

        Do 'SpielSchleife

            If MYMK3D.GetMausB = 2 Then     'rechter Mausknopf gedrückt ==> Spielschleife abbrechen
                Weiter = True
            End If

            If Not MYMK3D.GetIsClose Then   'Ist die WinMain-Form nicht geschlossen

                MYMK3D.MYDX.StartSynchronisation(True, False)

                ' Saving the position before SchaueCam lets either collision test below undo this
                ' frame's camera move.
                MYMK3D.MYDX.camWeltPositionXBackup = MYMK3D.MYDX.camWeltPositionX
                MYMK3D.MYDX.camWeltPositionYBackup = MYMK3D.MYDX.camWeltPositionY
                MYMK3D.MYDX.camWeltPositionZBackup = MYMK3D.MYDX.camWeltPositionZ
                MYMK3D.MYDX.SchaueCam(0.02, 5, False)

                MYMK3D.MYDX.SetzeTextur(1)
                ' The third argument is a third of the vertex span drawn: the 300 floor vertices
                ' give 100, the 60-vertex side walls 20, and the 30-vertex end walls 10.
                MYMK3D.MYDX.RenderPolygon(0, 0, 100)

                MYMK3D.MYDX.SetzeTextur(2)
                MYMK3D.MYDX.RenderPolygon(0, 300, 100)

                MYMK3D.MYDX.SetzeTextur(3)
                MYMK3D.MYDX.RenderPolygon(0, 600, 20)
                MYMK3D.MYDX.SetzeTextur(3)
                MYMK3D.MYDX.RenderPolygon(0, 660, 20)
                MYMK3D.MYDX.SetzeTextur(3)
                MYMK3D.MYDX.RenderPolygon(0, 720, 10)
                MYMK3D.MYDX.SetzeTextur(3)
                MYMK3D.MYDX.RenderPolygon(0, 750, 10)

                'Spielfigur drehen
                If Dreher >= 360 Then
                    ' Trace: 359 becomes 360 on one frame and 0 on the next, so 360 is shown for
                    ' one frame.
                    Dreher = 0
                Else
                    Dreher += 1S
                End If

                MYMK3D.MYDX.DrawMesh(0, MYMK3D.MYDX.MakeVector(1.25, 0, 3), MYMK3D.MYDX.MakeVector(0.3, 0.3, 0.3), 0, Dreher, 0)
                MYMK3D.MYDX.SetzeViewCam(MYMK3D.MYDX.camRotatedX, MYMK3D.MYDX.camRotatedY)

                'ist die Figur mit einer Kugel in eine Box (in X,Y,Z) gekommen
                If MYMK3D.MYDX.RaumCollision(MYMK3D.MYDX.MakeVector(-0.5, -0.5, -0.5), MYMK3D.MYDX.MakeVector(3, 1.5, 5.5), MYMK3D.MYDX.MakeVector(MYMK3D.MYDX.camWeltPositionX, MYMK3D.MYDX.camWeltPositionY, MYMK3D.MYDX.camWeltPositionZ)) Then
                    ' This box reaches 0.5 past the room on every side: X -0.5 to 3, Y -0.5 to
                    ' 1.5, Z -0.5 to 5.5.
                    MYMK3D.MYDX.camWeltPositionX = MYMK3D.MYDX.camWeltPositionXBackup
                    MYMK3D.MYDX.camWeltPositionY = MYMK3D.MYDX.camWeltPositionYBackup
                    MYMK3D.MYDX.camWeltPositionZ = MYMK3D.MYDX.camWeltPositionZBackup
                End If

                'ist die Figur mit einer Kugel in eine Kugeltest gekommen
                If MYMK3D.MYDX.VektorCollision(MYMK3D.MYDX.MakeVector(1.075, 0, 2.825), MYMK3D.MYDX.MakeVector(1.425, 0.78, 3.175), MYMK3D.MYDX.MakeVector(MYMK3D.MYDX.camWeltPositionX, MYMK3D.MYDX.camWeltPositionY, MYMK3D.MYDX.camWeltPositionZ)) Then
                    ' The tested box spans X 1.075-1.425, Y 0-0.78 and Z 2.825-3.175. That is
                    ' 0.175 either side of the mesh drawn at X 1.25, Z 3, so a camera moving into
                    ' the figure is put back.
                    MYMK3D.MYDX.camWeltPositionX = MYMK3D.MYDX.camWeltPositionXBackup
                    MYMK3D.MYDX.camWeltPositionY = MYMK3D.MYDX.camWeltPositionYBackup
                    MYMK3D.MYDX.camWeltPositionZ = MYMK3D.MYDX.camWeltPositionZBackup
                End If

                MYMK3D.MYDX.TextAusgabe(0, 5, "right button to exit", True)

                MYMK3D.MYDX.BerechneCam()
                MYMK3D.MYDX.EndeSynchronisation(cMK3D.mMK3D.FRAMES.WANTFRAME25)     'FPS-Anzahl begrenzen
            Else
                Weiter = True       'Abbruch der Schleife
                MYMK3D.DoEvents()   'nur hier die Ereignisse bearbeiten
            End If

        Loop Until Weiter

        ' Teardown runs setup in reverse: vertex buffer, then mesh and textures, then the light,
        ' and finally DeAktiviere as the counterpart of Aktiviere.
        KillAllVertexes()
        LöscheAlleSurfaces()
        MYMK3D.MYDX.SetzeLichtSchalter(1, False)
        MYMK3D.MYDX.FreigabeLicht(1)
        MYMK3D.MYDX.DeAktiviere()

    End Sub

#End Region

End Module
