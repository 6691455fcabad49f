<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>One test a job (J1-J13 in JOBS.md), each through Form1's own entry points.</summary>
Public Class Jobs
    ''' <summary>
    ''' Runs the real message loop rather than calling UpdateGame by hand. The first checks read the
    ''' state the constructor builds, and the painting checks read pixels drawn by OnPaint. The loop
    ''' checks prove that idle processing advances frames between Application.Run and the form
    ''' closing.
    ''' </summary>
    <Fact>
    Sub J01_StartBuildsTheFieldAndRunsTheLoop()
        Play(Sub(f)
                 Assert.Equal("Perfect Center Bucket - Skill Is the Only Shortcut", f.Text)
                 Assert.NotNull(f.Icon)
                 Assert.Equal(2, GetF(f, "obstacles").Count)
                 Assert.Equal(3, GetF(f, "enemies").Count)
                 ' Calls OnPaint by reflection into an off-screen 900 by 650 bitmap, so the
                 ' drawing can be read back pixel by pixel without showing the window.
                 Using bmp As New Bitmap(900, 650), g = Graphics.FromImage(bmp)
                     Run(f, "OnPaint", New PaintEventArgs(g, New Rectangle(0, 0, 900, 650)))
                     Assert.Equal(Color.DarkGreen.ToArgb(), bmp.GetPixel(885, 5).ToArgb())
                     Dim p = Ent(f, "player")
                     ' Samples 15 px in from the player's top-left corner, which the test expects
                     ' to fall inside the player's orange fill.
                     Assert.Equal(Color.DarkOrange.ToArgb(), bmp.GetPixel(CInt(p.X) + 15, CInt(p.Y) + 15).ToArgb())
                 End Using
                 ' Application.Run blocks until the form closes, so the close has to come from a
                 ' timer that ticks inside that loop; 300 ms leaves time for several idle frames
                 ' first.
                 Dim closer As New Timer With {.Interval = 300}
                 AddHandler closer.Tick, Sub()
                                             closer.Dispose()
                                             f.Close()
                                         End Sub
                 closer.Start()
                 ' Armed before Application.Run because closing opens a confirmation box that
                 ' blocks this thread; Answer's timer keeps ticking in the box's own loop and
                 ' clicks "Yes" so the close goes through.
                 Answer("Yes")
                 Application.Run(f)
                 Assert.True(GetF(f, "frameCounter") >= 2)
             End Sub)
    End Sub

    <Fact>
    Sub J02_ArrowKeyMovesThePlayer()
        Play(Sub(f)
                 ' Replaces the spawned enemies with one at (400, 600), so no enemy can reach the
                 ' player during the update.
                 SetEnemy(f, 400, 600)
                 Press(f, Keys.Right)
                 Run(f, "UpdateGame")
                 ' One update with Right held moves the player to X 106.75.
                 Assert.Equal(106.75F, Ent(f, "player").X)
                 Run(f, "OnKeyUp", New KeyEventArgs(Keys.Right))
                 Run(f, "UpdateGame")
                 ' After the key-up, a second update leaves X where it was, so movement follows
                 ' the held-key state rather than each press.
                 Assert.Equal(106.75F, Ent(f, "player").X)
             End Sub)
    End Sub

    <Fact>
    Sub J03_TouchPicksUpAndSpaceThrowsRight()
        Play(Sub(f)
                 SetEnemy(f, 400, 600)
                 ' With no velocity SetBall leaves the ball at rest, and (105, 205) is where the
                 ' test expects it to touch the player, so the next update picks it up.
                 SetBall(f, "Normal", 105, 205)
                 Run(f, "UpdateGame")
                 Assert.True(GetF(f, "hasBall"))
                 ' Space throws inside OnKeyDown itself, with no update in between: speed 12 to
                 ' the right plus a -2 vertical kick.
                 Press(f, Keys.Space)
                 Assert.False(GetF(f, "hasBall"))
                 Assert.True(GetF(f, "ballInFlight"))
                 Assert.Equal(12.0F, GetF(f, "ballVX"))
                 Assert.Equal(-2.0F, GetF(f, "ballVY"))
             End Sub)
    End Sub

    <Fact>
    Sub J04_ClickThrowsTowardTheClick()
        Play(Sub(f)
                 SetBall(f, "Normal", 0, 0)
                 SetF(f, "hasBall", True)
                 ' The click at (115, 415) has the same X as the throw position (115, 235), so the
                 ' expected velocity is (0, 12): speed 12 pointing straight down at the click.
                 Run(f, "OnMouseDown", New MouseEventArgs(MouseButtons.Left, 1, 115, 415, 0))
                 Assert.True(GetF(f, "ballInFlight"))
                 Assert.Equal(0F, GetF(f, "ballVX"))
                 Assert.Equal(12.0F, GetF(f, "ballVY"))
                 Assert.Equal(New PointF(115, 235), New PointF(Ent(f, "ball").X, Ent(f, "ball").Y))
             End Sub)
    End Sub

    <Fact>
    Sub J05_CentredCatchScoresAndCelebrates()
        Play(Sub(f)
                 ' Offset 40 counts as a centred catch. A score of 3 fits the Rules formula with
                 ' no bounces, combo 1 and no triple score.
                 IntoBucket(f, "Normal", 40)
                 Assert.Equal(3, GetF(f, "score"))
                 Assert.Equal(1, GetF(f, "combo"))
                 Assert.Equal(60, GetF(f, "sparkles").Count)
                 Assert.Equal(14, GetF(f, "bucketShakeFramesLeft"))
                 ' The catch must move the ball out of the bucket, so it no longer overlaps it.
                 Assert.False(Ent(f, "ball").Rect.IntersectsWith(Ent(f, "bucket").Rect))
             End Sub)
    End Sub

    <Fact>
    Sub J06_BallBouncesOffAnObstacle()
        Play(Sub(f)
                 ' The ball starts 12 px left of obstacle 1, moving right at 5. The hit flips VX,
                 ' counts a bounce, takes one HP and makes 14 dust particles, and the obstacle
                 ' stays.
                 HitObstacle(f, 1, "Normal")
                 Assert.True(GetF(f, "ballVX") < 0)
                 Assert.Equal(1, GetF(f, "bounceCount"))
                 Assert.Equal(2, GetF(f, "obstacleHP")(1))
                 Assert.Equal(14, GetF(f, "dustParticles").Count)
                 Assert.Equal(2, GetF(f, "obstacles").Count)
             End Sub)
    End Sub

    <Fact>
    Sub J07_EnemyStealsTheHeldBallAndBouncesOff()
        Play(Sub(f)
                 ' The enemy sits on the player while the ball is held. The steal costs the ball
                 ' but no life.
                 SetEnemy(f, 100, 200)
                 SetF(f, "hasBall", True)
                 Run(f, "UpdateGame")
                 Assert.False(GetF(f, "hasBall"))
                 Assert.Equal(29, GetF(f, "pickupCooldown"))
                 Assert.Equal(3, GetF(f, "lives"))
                 Assert.Equal(New PointF(-2, -2), GetF(f, "enemyVel")(0))
                 ' The velocity reverses from (2, 2) to (-2, -2) and is applied once in the same
                 ' update: 100 + (-2) = 98.
                 Assert.Equal(98.0F, GetF(f, "enemies")(0).X)
             End Sub)
    End Sub

    <Fact>
    Sub J08_LastLostBallEndsTheGameAndStartsOver()
        Play(Sub(f)
                 SetF(f, "score", 7)
                 SetF(f, "lives", 1)
                 ' A ball at rest at X -100 is off the left edge, and with one life left its loss
                 ' ends the game. Answer("OK") dismisses the game-over box, after which everything
                 ' restarts.
                 SetBall(f, "Normal", -100, 200)
                 Answer("OK")
                 Run(f, "UpdateGame")
                 Assert.Equal(3, GetF(f, "lives"))
                 Assert.Equal(0, GetF(f, "score"))
                 Assert.Equal("Running", GetF(f, "cGameState").ToString())
                 Assert.True(DirectCast(GetF(f, "secondTimer"), Timer).Enabled)
             End Sub)
    End Sub

    <Fact>
    Sub J09_ClockTicksAndEndsTheRound()
        Play(Sub(f)
                 Dim deadline = Now.AddSeconds(3)
                 ' Pumps messages for up to 3 s so secondTimer can tick once, taking 180 to 179.
                 While GetF(f, "timeLeft") = 180 AndAlso Now < deadline
                     Application.DoEvents()
                     Threading.Thread.Sleep(20)
                 End While
                 Assert.Equal(179, GetF(f, "timeLeft"))
                 SetF(f, "timeLeft", 1)
                 ' Countdown takes the timer's Tick signature, hence the Nothing sender.
                 Run(f, "Countdown", Nothing, EventArgs.Empty)
                 ' At zero the round ends. The clock refills to 180, lives go from 3 to 6, and a
                 ' fourth enemy appears.
                 Assert.True(GetF(f, "gamePhase"))
                 Assert.Equal(180, GetF(f, "timeLeft"))
                 Assert.Equal(6, GetF(f, "lives"))
                 Assert.Equal(4, GetF(f, "enemies").Count)
             End Sub)
    End Sub

    <Fact>
    Sub J10_DifficultyStepsEvery300Updates()
        Play(Sub(f)
                 SetEnemy(f, 400, 600)
                 ' At 299, one update reaches the 300-update step, which scales obstacle 1's
                 ' vertical speed by 1 + 0.1125, sets bucketFrequency to 0.017 and, with a score
                 ' of 20, a bucket height of 70.
                 SetF(f, "difficultyTimer", 299)
                 SetF(f, "score", 20)
                 Run(f, "UpdateGame")
                 Assert.Equal(-2.0F * (1.0F + 0.1125F), GetF(f, "obstacleVel")(1).Y)
                 Assert.Equal(0.017F, GetF(f, "bucketFrequency"))
                 Assert.Equal(70, Ent(f, "bucket").H)
             End Sub)
    End Sub

    <Fact>
    Sub J11_PauseStopsPlayAndIgnoresThrows()
        Play(Sub(f)
                 SetF(f, "hasBall", True)
                 ' P stops secondTimer, and the throws that follow must not release the held ball.
                 Press(f, Keys.P)
                 Assert.False(DirectCast(GetF(f, "secondTimer"), Timer).Enabled)
                 Press(f, Keys.Space)
                 Run(f, "OnMouseDown", New MouseEventArgs(MouseButtons.Left, 1, 500, 300, 0))
                 ' The 100 ms sleep gives GameLoopIdle elapsed time to turn into frames; while
                 ' paused, frameCounter must still stay at 0.
                 Threading.Thread.Sleep(100)
                 Run(f, "GameLoopIdle", Nothing, EventArgs.Empty)
                 Assert.True(GetF(f, "hasBall"))
                 Assert.Equal(0, GetF(f, "frameCounter"))
                 Press(f, Keys.P)
                 Assert.True(DirectCast(GetF(f, "secondTimer"), Timer).Enabled)
                 Threading.Thread.Sleep(100)
                 Run(f, "GameLoopIdle", Nothing, EventArgs.Empty)
                 ' After unpausing, the same sleep and idle call yield at least two frames.
                 Assert.True(GetF(f, "frameCounter") >= 2)
             End Sub)
    End Sub

    <Fact>
    Sub J12_RestartRestoresTheStart()
        Play(Sub(f)
                 ' Pushes every field R restores away from its start value, including the writable
                 ' OBSTACLE_SPEED_SCALE and a cleared obstacle list, so each assertion after R
                 ' proves a reset.
                 For Each name In {"score", "combo", "lastComboMilestone", "difficultyTimer"}
                     SetF(f, name, 50)
                 Next
                 SetF(f, "lives", 1)
                 SetF(f, "timeLeft", 20)
                 SetF(f, "gamePhase", True)
                 SetF(f, "OBSTACLE_SPEED_SCALE", -0.1125F)
                 SetF(f, "tripleScoreActive", True)
                 GetF(f, "obstacles").Clear()
                 Press(f, Keys.R)
                 For Each name In {"score", "combo", "lastComboMilestone", "difficultyTimer"}
                     Assert.Equal(0, GetF(f, name))
                 Next
                 Assert.Equal(3, GetF(f, "lives"))
                 Assert.Equal(180, GetF(f, "timeLeft"))
                 Assert.False(GetF(f, "gamePhase"))
                 Assert.False(GetF(f, "tripleScoreActive"))
                 Assert.Equal(0.1125F, GetF(f, "OBSTACLE_SPEED_SCALE"))
                 ' R rebuilds the two obstacles together with their matching HP list.
                 Assert.Equal(2, GetF(f, "obstacles").Count)
                 Assert.Equal(2, GetF(f, "obstacleHP").Count)
                 Assert.Equal(3, GetF(f, "enemies").Count)
             End Sub)
    End Sub

    <Fact>
    Sub J13_QuitAsksFirst()
        Play(Sub(f)
                 ' Each Answer is armed before the call that opens a box, since the box blocks
                 ' this thread. "No" to Escape keeps the game running and its clock enabled.
                 Answer("No")
                 Press(f, Keys.Escape)
                 Assert.Equal("Running", GetF(f, "cGameState").ToString())
                 Assert.True(DirectCast(GetF(f, "secondTimer"), Timer).Enabled)
                 Dim closing As New FormClosingEventArgs(CloseReason.UserClosing, False)
                 Answer("No")
                 ' Declining the close prompt sets Cancel on the event arguments.
                 Run(f, "OnFormClosing", closing)
                 Assert.True(closing.Cancel)
                 Answer("Yes")
                 Press(f, Keys.Q)
                 Assert.Equal("Stopped", GetF(f, "cGameState").ToString())
             End Sub)
    End Sub
End Class
