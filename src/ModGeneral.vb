Module ModGeneral

    ''' <summary>
    ''' The region of the picture's pixels that are not fully transparent, in the picture's own pixel
    ''' coordinates: the union of each row's runs of pixels whose alpha is not 0.
    ''' </summary>
    Public Function MakeRegion(ByVal img As Image) As Region
        Dim bm As New Bitmap(img)
        Dim reg As New Region(Rectangle.Empty)
        Dim x, y, runStart As Integer

        For y = 0 To bm.Height - 1
            x = 0
            While x < bm.Width
                If bm.GetPixel(x, y).A = 0 Then
                    x = x + 1
                Else
                    runStart = x
                    While x < bm.Width AndAlso bm.GetPixel(x, y).A <> 0
                        x = x + 1
                    End While
                    reg.Union(New Rectangle(runStart, y, x - runStart, 1))
                End If
            End While
        Next

        bm.Dispose()
        Return reg
    End Function

End Module
