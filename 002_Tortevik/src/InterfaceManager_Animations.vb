Partial Public Class InterfaceManager

    ''' <summary>
    ''' Asks the game panel to repaint in the view that SetGameViewState has just set. The state
    ''' change then ends in AnimationWatcher once the animator is idle.
    ''' </summary>
    Public Shared Sub UpdateGameView()
        GameWindow.pn_Game.Invalidate()
    End Sub

    ''' <summary>
    ''' One frame of the grey glow drawn by DrawShake. The grayscale snapshot rises 4 opacity a step
    ''' to full, stays there for MaximumShakeMagnitude steps, then fades 1 a step: with the 64 that
    ''' DoGrayScaleGlow sets, about 2 seconds in all.
    ''' </summary>
    Private Shared Function GrayScaleGlowAnimation() As Boolean
        ShakePoint = Point.Empty
        If Not FadingScreenShake Then
            ScreenShakeOpacity = Math.Min(ScreenShakeOpacity + 4, 255)
            If ScreenShakeOpacity = 255 Then
                FadingScreenShake = True
                CurrentShakeMagnitude = MaximumShakeMagnitude
            End If
        ElseIf CurrentShakeMagnitude > 0 Then
            CurrentShakeMagnitude -= 1
        Else
            ScreenShakeOpacity -= 1
            Return ScreenShakeOpacity = 0
        End If
        Return False
    End Function

    ''' <summary>
    ''' One frame of the shake drawn by DrawShake. While the magnitude runs down by 0.01 a step (2.5
    ''' lasts 250 steps, about 1.25 s), the glowing snapshot fades in and jumps each step to an
    ''' offset of MinimumShakeOffset to MaximumShakeOffset pixels either way, scaled by the magnitude
    ''' left. Then it fades out in place.
    ''' </summary>
    Private Shared Function ScreenShakeAnimation() As Boolean
        If FadingScreenShake Then
            ScreenShakeOpacity = Math.Max(ScreenShakeOpacity - 8, 0)
            Return ScreenShakeOpacity = 0
        End If
        ScreenShakeOpacity = Math.Min(ScreenShakeOpacity + 16, 255)
        CurrentShakeMagnitude = Math.Max(CurrentShakeMagnitude - 0.01F, 0)
        Dim scale As Single = CurrentShakeMagnitude / MaximumShakeMagnitude
        ShakePoint = New Point(CInt(ShakeOffset() * scale), CInt(ShakeOffset() * scale))
        If CurrentShakeMagnitude = 0 Then FadingScreenShake = True
        Return False
    End Function

    Private Shared Function ShakeOffset() As Single
        Dim offset As Single = MinimumShakeOffset + CSng(RND.NextDouble) * (MaximumShakeOffset - MinimumShakeOffset)
        Return If(RND.Next(0, 1) = 0, -offset, offset)
    End Function

    ''' <summary>
    ''' One frame of the candle flicker, a background animation that DrawCandleGlow stops. The glow
    ''' swells to a random size of up to 8% larger at a random speed, shrinks back, rests for up to
    ''' 40 steps and starts again. It grows about its centre, so it stays in place.
    ''' </summary>
    Private Shared Function CandleAnimation() As Boolean
        If CandleDelay > 0 Then
            CandleDelay -= 1
            Return False
        End If
        If ResetCandle Or CandleMaxSize = 0 Then
            ResetCandle = False
            CandleFading = False
            CandleCurrentSize = 1
            CandleMaxSize = 1 + RND.Next(2, 8) / 100.0F
            CandleSpeed = RND.Next(5, 20) / 10000.0F
        End If
        If CandleFading Then
            CandleCurrentSize = Math.Max(CandleCurrentSize - CandleSpeed, 1)
            If CandleCurrentSize = 1 Then
                ResetCandle = True
                CandleDelay = RND.Next(0, 40)
            End If
        Else
            CandleCurrentSize = Math.Min(CandleCurrentSize + CandleSpeed, CandleMaxSize)
            If CandleCurrentSize = CandleMaxSize Then CandleFading = True
        End If
        CandlePoint = New Point(CInt(-CandleTexture.Width * (CandleCurrentSize - 1) / 2), CInt(-CandleTexture.Height * (CandleCurrentSize - 1) / 2))
        Return False
    End Function

End Class
