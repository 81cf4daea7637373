Namespace cMK3D

    Public Module mMK3D

        Public Structure D3DVERTEX
            ''' <summary>
            ''' Position, normal and texture coordinates; Rechteck fills every field.
            ''' </summary>
            Public x, y, z, nx, ny, nz, tu, tv As Single
        End Structure

        Public Enum FRAMES    'Bilder je Sekunde
            ''' <summary>
            ''' 1000 \ 25 gives a frame budget of 40 ms.
            ''' </summary>
            WANTFRAME25 = 25
        End Enum

    End Module

End Namespace
