''' <summary>The rules that the jobs rest on, related cases grouped.</summary>
Public Class Rules
    <Fact>
    Sub CatchScoreCountsTypeBouncesCentreComboAndTripleScore()
        Play(Sub(f)
                 ' Heavy (2), 7 bounces capped at 5, centred, combo 3 -> 4, triple score: (3 + 5) * 4 * 6.
                 SetF(f, "combo", 3)
                 ' Both frame counters are set well above the two updates IntoBucket runs, so the
                 ' combo of 3 is extended rather than dropped and triple score is still on at the
                 ' catch.
                 SetF(f, "comboDecayFramesLeft", 100)
                 SetF(f, "bounceCount", 7)
                 SetF(f, "tripleScoreActive", True)
                 SetF(f, "tripleScoreFramesLeft", 100)
                 IntoBucket(f, "Heavy", 40)
                 ' The total is 8 * 4 * 6 = 192.
                 Assert.Equal(192, GetF(f, "score"))
                 Assert.Equal(4, GetF(f, "combo"))
                 ' Timed (3), 2 bounces, off-centre: (1 + 2) * 3, and the combo ends.
                 SetF(f, "score", 0)
                 SetF(f, "bounceCount", 2)
                 SetF(f, "tripleScoreActive", False)
                 ' Offset 5 lands off-centre, unlike the 40 used elsewhere.
                 IntoBucket(f, "Timed", 5)
                 Assert.Equal(9, GetF(f, "score"))
                 Assert.Equal(0, GetF(f, "combo"))
             End Sub)
    End Sub

    <Fact>
    Sub ComboMilestonesPayOncePerChain()
        Play(Sub(f)
                 SetF(f, "combo", 5)
                 ' Each milestone is called twice but pays once. Combo 5 adds 25 and turns on slow
                 ' motion; combo 10 adds 75 (reaching 100) and turns on triple score and the
                 ' magnet.
                 f.HandleComboMilestones()
                 f.HandleComboMilestones()
                 Assert.Equal(25, GetF(f, "score"))
                 Assert.True(GetF(f, "slowMoActive"))
                 SetF(f, "combo", 10)
                 f.HandleComboMilestones()
                 f.HandleComboMilestones()
                 Assert.Equal(100, GetF(f, "score"))
                 Assert.True(GetF(f, "tripleScoreActive"))
                 Assert.True(GetF(f, "magnetActive"))
             End Sub)
    End Sub

    <Fact>
    Sub CentredCatchesRewardEvery5th6th7thAnd10th()
        ' Each pair is an Object array mixing a combo and a field name, so reward(0) and reward(1)
        ' are late-bound. Each case gets a fresh Form1 from its own Play.
        For Each reward In {({4, "slowMoActive"}), ({5, "autoAimActive"}), ({6, "magnetActive"}), ({9, "tripleScoreActive"})}
            Play(Sub(f)
                     SetF(f, "combo", reward(0))
                     SetF(f, "comboDecayFramesLeft", 100)
                     ' A lastComboMilestone of 10 shuts out the milestone path that
                     ' ComboMilestonesPayOncePerChain shows setting slow motion and triple score,
                     ' so any flag set here must come from the catch itself, which takes the combo
                     ' to 5, 6, 7 or 10.
                     SetF(f, "lastComboMilestone", 10)
                     IntoBucket(f, "Normal", 40)
                     Assert.Equal(reward(0) + 1, GetF(f, "combo"))
                     Assert.True(GetF(f, reward(1)), reward(1))
                 End Sub)
        Next
    End Sub

    <Fact>
    Sub BreakableObstacleLosesHpAndBreaks()
        Play(Sub(f)
                 ' A Normal hit on breakable obstacle 0 leaves 2 HP and scores 2.
                 HitObstacle(f, 0, "Normal")
                 Assert.Equal(2, GetF(f, "obstacleHP")(0))
                 Assert.Equal(2, GetF(f, "score"))
                 ' The Heavy hit breaks it and scores 12 more, taking the total to 14.
                 HitObstacle(f, 0, "Heavy")
                 Assert.Equal(14, GetF(f, "score"))
                 ' The seven obstacle lists run in parallel, so breaking obstacle 0 must drop its
                 ' entry from each; the one left is the former obstacle 1, now at index 0 with X
                 ' 500.
                 For Each name In {"obstacles", "obstacleVel", "obstacleMoveTypes", "obstacleLanes", "obstacleHP", "obstacleMaxHP", "obstacleBreakable"}
                     Assert.Equal(1, GetF(f, name).Count)
                 Next
                 Assert.Equal(500.0F, GetF(f, "obstacles")(0).X)
             End Sub)
    End Sub

    <Fact>
    Sub ReflectMirrorsAboutTheNormal()
        Play(Sub(f)
                 ' The expected results match v − 2(v·n̂)n̂ with the normal scaled to unit length.
                 ' Here n̂ = (-1, 0) and v·n̂ = -5, so (5, 3) − (10, 0) = (-5, 3).
                 Assert.Equal(New PointF(-5, 3), Run(f, "Reflect", New PointF(5, 3), New PointF(-2, 0)))
                 ' With n̂ = (0.707, 0.707), v·n̂ = -2.828, so (-4, 0) + (4, 4) = (0, 4); this is
                 ' compared to four places because of rounding.
                 Dim diagonal As PointF = Run(f, "Reflect", New PointF(-4, 0), New PointF(1, 1))
                 Assert.Equal(0, diagonal.X, 4)
                 Assert.Equal(4, diagonal.Y, 4)
                 ' A zero normal returns the velocity unchanged.
                 Assert.Equal(New PointF(5, 3), Run(f, "Reflect", New PointF(5, 3), New PointF(0, 0)))
             End Sub)
    End Sub

    <Fact>
    Sub GravityAndDragFollowTheBallType()
        Play(Sub(f)
                 SetEnemy(f, 400, 600)
                 ' The ball starts with VY 0, so after one update VY is that type's gravity times
                 ' its drag. Heavy's expected value includes two drag factors.
                 For Each type In {({"Normal", 0.175F * 0.995F}), ({"Heavy", 0.14F * 0.992F * 0.99F}), ({"Bouncy", 0.07F * 0.998F})}
                     ' The 0.5 VX only puts the ball in flight, mid-field and clear of the edges.
                     SetBall(f, type(0), 650, 300, 0.5F)
                     Run(f, "UpdateGame")
                     Assert.Equal(CSng(type(1)), CSng(GetF(f, "ballVY")), 5)
                 Next
             End Sub)
    End Sub

    <Fact>
    Sub BouncyBallBouncesOffTheWallsOthersAreLost()
        Play(Sub(f)
                 SetEnemy(f, 400, 600)
                 ' The Bouncy ball starts 1 px past the left edge moving left. It is set back to X
                 ' 0, sent right, and costs no life.
                 SetBall(f, "Bouncy", -1, 300, -3)
                 Run(f, "UpdateGame")
                 Assert.True(GetF(f, "ballVX") > 0)
                 Assert.Equal(0F, Ent(f, "ball").X)
                 Assert.Equal(3, GetF(f, "lives"))
                 ' A Normal ball at X -20 is lost instead, costing a life and ending its flight.
                 SetBall(f, "Normal", -20, 300, -3)
                 Run(f, "UpdateGame")
                 Assert.Equal(2, GetF(f, "lives"))
                 Assert.False(GetF(f, "ballInFlight"))
             End Sub)
    End Sub

    <Fact>
    Sub ExpiredTimedBallCostsALife()
        Play(Sub(f)
                 SetEnemy(f, 400, 600)
                 SetBall(f, "Timed", 650, 300)
                 ' A Timed ball lying on the field with one frame left expires on this update and
                 ' costs a life.
                 SetF(f, "timedBallFramesLeft", 1)
                 Run(f, "UpdateGame")
                 Assert.Equal(2, GetF(f, "lives"))
                 ' The same expiry while the ball is held costs nothing; lives stay at 2.
                 SetF(f, "hasBall", True)
                 SetF(f, "currentBallType", "Timed")
                 SetF(f, "timedBallFramesLeft", 1)
                 Run(f, "UpdateGame")
                 Assert.Equal(2, GetF(f, "lives"))
             End Sub)
    End Sub

    <Fact>
    Sub ContactCostsALifeOnlyAfterTheFirstRound()
        Play(Sub(f)
                 ' First round: pushed out of an obstacle, no life lost.
                 SetEnemy(f, 400, 600)
                 ' In the first round, a player overlapping an obstacle is pushed out to X 270 and
                 ' keeps all 3 lives.
                 SetF(f, "player", New Form1.Entity With {.X = 275, .Y = 200, .W = 30, .H = 30})
                 Run(f, "UpdateGame")
                 Assert.Equal(270.0F, Ent(f, "player").X)
                 Assert.Equal(3, GetF(f, "lives"))
                 ' Later rounds: an enemy's touch costs a life, then a second of safety.
                 SetF(f, "gamePhase", True)
                 ' SetEnemy puts a fresh enemy on the player each time. The first touch costs a
                 ' life, and the second, one update later, falls in the safety window.
                 SetEnemy(f, 270, 200)
                 Run(f, "UpdateGame")
                 Assert.Equal(2, GetF(f, "lives"))
                 SetEnemy(f, 270, 200)
                 Run(f, "UpdateGame")
                 Assert.Equal(2, GetF(f, "lives"))
             End Sub)
    End Sub

    <Fact>
    Sub EnemyKnocksAFlyingBallBack()
        Play(Sub(f)
                 SetEnemy(f, 650, 300)
                 SetF(f, "combo", 2)
                 ' The flying ball overlaps the enemy. The test expects it stopped dead, pushed
                 ' left of the enemy's X, and the combo of 2 dropped to 0.
                 SetBall(f, "Normal", 655, 305, 4)
                 Run(f, "UpdateGame")
                 Assert.False(GetF(f, "ballInFlight"))
                 Assert.Equal(0F, GetF(f, "ballVX"))
                 Assert.True(Ent(f, "ball").X < 650)
                 Assert.Equal(0, GetF(f, "combo"))
             End Sub)
    End Sub

    <Fact>
    Sub PlayerStaysOnScreen()
        Play(Sub(f)
                 SetEnemy(f, 400, 600)
                 ' The player is clamped to (0, 0) on one side and to the client size minus its 30
                 ' px on the other.
                 SetF(f, "player", New Form1.Entity With {.X = -40, .Y = -40, .W = 30, .H = 30})
                 Run(f, "UpdateGame")
                 Assert.Equal(New PointF(0, 0), New PointF(Ent(f, "player").X, Ent(f, "player").Y))
                 SetF(f, "player", New Form1.Entity With {.X = 5000, .Y = 5000, .W = 30, .H = 30})
                 Run(f, "UpdateGame")
                 Assert.Equal(f.ClientSize.Width - 30.0F, Ent(f, "player").X)
                 Assert.Equal(f.ClientSize.Height - 30.0F, Ent(f, "player").Y)
             End Sub)
    End Sub

    <Fact>
    Sub ClockSpawnsObstaclesFrom150AndEnemiesUpToSix()
        Play(Sub(f)
                 ' Empties all seven parallel obstacle lists so the spawn can be counted from
                 ' zero.
                 For Each name In {"obstacles", "obstacleLanes", "obstacleVel", "obstacleMoveTypes", "obstacleHP", "obstacleMaxHP", "obstacleBreakable"}
                     GetF(f, name).Clear()
                 Next
                 SetF(f, "timeLeft", 152)
                 ' From 152, the first tick spawns no obstacle and the second does. The next one
                 ' is due at 135, and one enemy has been added, making 4.
                 Run(f, "Countdown", Nothing, EventArgs.Empty)
                 Assert.Equal(0, GetF(f, "obstacles").Count)
                 Run(f, "Countdown", Nothing, EventArgs.Empty)
                 Assert.Equal(1, GetF(f, "obstacles").Count)
                 Assert.Equal(1, GetF(f, "obstacleHP").Count)
                 Assert.Equal(135, GetF(f, "nextObstacleTime"))
                 Assert.Equal(4, GetF(f, "enemies").Count)
                 ' Two manual spawns reach 6. A later tick that would add an enemy must leave the
                 ' count at 6.
                 f.SpawnEnemy()
                 f.SpawnEnemy()
                 SetF(f, "timeLeft", 121)
                 Run(f, "Countdown", Nothing, EventArgs.Empty)
                 Assert.Equal(6, GetF(f, "enemies").Count)
             End Sub)
    End Sub

    <Fact>
    Sub BucketShrinksToAFloor()
        Play(Sub(f)
                 SetEnemy(f, 400, 600)
                 SetF(f, "score", 7)
                 Run(f, "UpdateGame")
                 ' Bucket height is expected to be 84 at a score of 7, and to stop at 35 however
                 ' high the score goes.
                 Assert.Equal(84, Ent(f, "bucket").H)
                 SetF(f, "score", 100)
                 Run(f, "UpdateGame")
                 Assert.Equal(35, Ent(f, "bucket").H)
             End Sub)
    End Sub

    <Fact>
    Sub BucketHoldsInAPauseAndSpeedsUpInABurst()
        Play(Sub(f)
                 SetEnemy(f, 400, 600)
                 SetF(f, "bucketMoveMode", "Paused")
                 SetF(f, "bucketModeFramesLeft", 1)
                 ' On a pause's last frame the phase stays 0 and the mode returns to Normal.
                 Run(f, "UpdateGame")
                 Assert.Equal(0F, GetF(f, "bucketPhase"))
                 Assert.Equal("Normal", GetF(f, "bucketMoveMode").ToString())
                 SetF(f, "bucketMoveMode", "Burst")
                 SetF(f, "bucketModeFramesLeft", 10)
                 Run(f, "UpdateGame")
                 ' A burst advances the phase 2.5 times the usual step: 0.015 * 2.5 = 0.0375.
                 Assert.Equal(0.015F * 2.5F, GetF(f, "bucketPhase"))
                 Dim b = Ent(f, "bucket")
                 ' Bucket Y is the middle of the travel range, (height − 90) / 2, plus sin(phase)
                 ' times that half-range less 10.
                 Assert.Equal((f.ClientSize.Height - 90) / 2 + Math.Sin(0.0375) * ((f.ClientSize.Height - 90) / 2 - 10), b.Y, 3)
             End Sub)
    End Sub

    <Fact>
    Sub AutoAimTurnsThrowsTowardTheBucket()
        Play(Sub(f)
                 SetEnemy(f, 400, 600)
                 ' With the bucket straight above the player, auto aim turns the throw straight
                 ' up. This is speed 12 plus the -2 vertical kick seen in the Space throw, giving
                 ' (0, -14).
                 f.ActivateAutoAim()
                 ' Bucket straight above the player: Space throws straight up (plus the kick).
                 SetF(f, "bucket", New Form1.Entity With {.X = 600, .Y = 100, .W = 30, .H = 90})
                 SetF(f, "player", New Form1.Entity With {.X = 600, .Y = 400, .W = 30, .H = 30})
                 SetBall(f, "Normal", 0, 0)
                 SetF(f, "hasBall", True)
                 f.ThrowStraight()
                 Assert.Equal(0F, GetF(f, "ballVX"))
                 Assert.Equal(-14.0F, GetF(f, "ballVY"))
                 ' A click to the right blends 75 % click with 25 % bucket: (0.949, -0.316).
                 SetF(f, "hasBall", True)
                 ' Clears the cooldown the previous throw set, so that throw does not block this
                 ' one.
                 SetF(f, "throwCooldown", 0)
                 Run(f, "OnMouseDown", New MouseEventArgs(MouseButtons.Left, 1, 715, 415, 0))
                 ' Speed 12 times the blended direction: 12 * 0.949 = 36 / √10 and 12 * -0.316 =
                 ' -12 / √10.
                 Assert.Equal(36 / Math.Sqrt(10), CSng(GetF(f, "ballVX")), 4)
                 Assert.Equal(-12 / Math.Sqrt(10), CSng(GetF(f, "ballVY")), 4)
                 Assert.Equal(1, GetF(f, "autoAimThrowsLeft"))
                 SetF(f, "hasBall", True)
                 SetF(f, "throwCooldown", 0)
                 ' After two aimed throws one is left, and this third throw ends auto aim.
                 f.ThrowStraight()
                 Assert.False(GetF(f, "autoAimActive"))
             End Sub)
    End Sub
End Class
