' Private and protected members are reached by reflection.
Public Class RaumTests

    ''' <summary>
    ''' Read once, so every test shares this MK3D and its camera state.
    ''' </summary>
    Shared ReadOnly MK As cMK3D.MK3D = Feld("MYMK3D")

    Shared Function Feld(Name As String) As Object
        ' Static field, hence Nothing as the target.
        Return GetType(mWinMain).GetField(Name, BindingFlags.NonPublic Or BindingFlags.Static).GetValue(Nothing)
    End Function

    Shared Sub Melde(Ziel As Control, Name As String, E As EventArgs)
        ' Calls the protected On method, so the handlers added in ShowForm run as if the user had
        ' acted.
        GetType(Control).GetMethod(Name, BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(Ziel, {E})
    End Sub

    ' Shows the form, holds Taste and runs MYMAIN, doing Tat at the 100th redraw.
    Shared Sub Lauf(Taste As Keys, Tat As Action(Of Control))
        MK.ShowForm()
        Dim Bild = MK.GetPictureBox, N = 0
        ' No KeyUp follows, so Taste stays in Tasten for the whole run.
        Melde(Bild.FindForm, "OnKeyDown", New KeyEventArgs(Taste))
        ' Present's Refresh raises Invalidated once per frame, so N counts frames.
        AddHandler Bild.Invalidated, Sub()
                                         N += 1
                                         If N = 100 Then Tat(Bild)
                                     End Sub
        ' Runs on this thread and returns only when its loop ends, so Tat must end it.
        GetType(mWinMain).GetMethod("MYMAIN", BindingFlags.NonPublic Or BindingFlags.Static).Invoke(Nothing, Nothing)
    End Sub

    <Fact>
    Public Sub RaumZeigtNachInnen()
        InitAllVertexes()
        Dim B As cMK3D.mMK3D.D3DVERTEX() = Feld("ArrayBuffer")
        ' Each part's slots, its normal, and its plane: Dot(normal, corner) = D.
        For Each T In {(0, 300, Vector3.UnitY, 0F), (300, 600, -Vector3.UnitY, -1F), (600, 660, Vector3.UnitX, 0F), (660, 720, -Vector3.UnitX, -2.5F), (720, 750, -Vector3.UnitZ, -5F), (750, 780, Vector3.UnitZ, 0F)}
            For i = T.Item1 To T.Item2 - 1 Step 3
                Dim E = B.Skip(i).Take(3).Select(Function(V) New Vector3(V.x, V.y, V.z)).ToArray
                Assert.All(E, Sub(P) Assert.Equal(T.Item4, Vector3.Dot(P, T.Item3)))
                Assert.Equal(T.Item3, New Vector3(B(i).nx, B(i).ny, B(i).nz))
                ' A positive dot product means E(0), E(1), E(2) wind so that their edge cross
                ' product points along the listed normal, as Rechteck builds them.
                Assert.True(Vector3.Dot(Vector3.Cross(E(1) - E(0), E(2) - E(0)), T.Item3) > 0)
            Next
        Next
    End Sub

    <Fact>
    Public Sub GehenHältVorDerFigurUndRechteTasteEndet()
        Lauf(Keys.Up, Sub(B) Melde(B, "OnMouseDown", New MouseEventArgs(MouseButtons.Right, 1, 0, 0, 0)))
        ' After 100 frames with Up held, the camera must have stopped within this narrow Z range
        ' with its height unchanged.
        Assert.InRange(MK.MYDX.camWeltPositionZ, 2.3F, 2.325F)
        Assert.Equal(0.5F, MK.MYDX.camWeltPositionY)
        ' The device draws edges in the texture's first pixel's colour, so that colour showing
        ' anywhere proves something was drawn with this texture.
        Dim Bild As Bitmap = MK.GetPictureBox.Image, Boden = New Bitmap("bmp/blatt.bmp").GetPixel(0, 0)
        Assert.Contains(Boden, Enumerable.Range(0, Bild.Width * Bild.Height).Select(Function(i) Bild.GetPixel(i Mod Bild.Width, i \ Bild.Width)))
        MK.CloseForm()
    End Sub

    <Fact>
    Public Sub LinksDrehtUndSchließenEndet()
        ' Closing the form raises FormClosed, which sets IsClose.
        Lauf(Keys.Left, Sub(Bild) Bild.FindForm.Close())
        Assert.True(MK.GetIsClose)
        ' Left held adds to camRotatedX on each step.
        Assert.True(MK.MYDX.camRotatedX > 90)
    End Sub

    <Fact>
    Public Sub RaumCollisionHältImRaum()
        ' Shrunk by 0.5, the centre may lie from 0 to 2.5 in X, 0 to 1 in Y and 0 to 5 in Z.
        Dim Min = New Vector3(-0.5), Max = New Vector3(3, 1.5, 5.5)
        Assert.False(MK.MYDX.RaumCollision(Min, Max, New Vector3(1.25, 0.5, 2)))
        Assert.True(MK.MYDX.RaumCollision(Min, Max, New Vector3(-0.1, 0.5, 2)))
    End Sub

End Class
