''' <summary>
''' Runs a single-window arcade game in which the player carries a ball, throws it at a bucket that
''' sweeps up and down the right side, and avoids obstacles and roaming enemies. The constructor
''' builds the starting entities, then hooks a one-second Countdown timer and the Application.Idle
''' event. GameLoopIdle turns elapsed stopwatch time into fixed 1/30-second calls to UpdateGame
''' while the state is Running, and always requests a repaint so OnPaint draws from the same fields.
''' Key and mouse handlers only set movement flags, throw, pause, restart or quit. Obstacle data
''' lives in seven parallel lists indexed together, so every add or remove must touch all of them at
''' the same index, and losing the last life calls RestartGame, which rebuilds the constructor's
''' starting state.
''' </summary>
Public Class Form1
    Inherits Form
    ''' <summary>
    ''' GameLoopIdle advances the simulation only while this is Running; Paused still repaints, so
    ''' the overlay shows. Stopped is set only when quitting is confirmed, and OnFormClosing lets
    ''' the window close only in that state.
    ''' </summary>
    Dim cGameState As GameState = GameState.Running

    ''' <summary>
    ''' Entity is a Structure, so reading one from a List or a For Each yields a copy; loops that
    ''' move obstacles or enemies must write the copy back by index, while the player, ball and
    ''' bucket fields can be changed in place.
    ''' </summary>
    Public Structure Entity ' player, ball, bucket, obstacle
        Public X, Y As Single
        Public W, H As Integer
        Public ReadOnly Property Rect As Rectangle

            Get
                ' CInt rounds to the nearest integer, halves going to the even neighbour, so X =
                ' 10.6 gives a left edge of 11 and X = 2.5 gives 2; every collision test uses
                ' these rounded rectangles, not the Single positions.
                Return New Rectangle(CInt(X), CInt(Y), W, H)
            End Get

        End Property

    End Structure

    ''' <summary>
    ''' SpawnBall rolls the type for each new ball; the type then selects gravity, drag, throw
    ''' speed, obstacle damage, bounce scaling, base score and draw colour.
    ''' </summary>
    Public Enum BallType
        Normal
        Heavy
        Bouncy
        Timed
    End Enum

    Private Enum GameState
        Running
        Paused
        Stopped
    End Enum

    ''' <summary>
    ''' Normal advances bucketPhase by the frequency each update, Paused holds it still, and Burst
    ''' advances it 2.5 times as far; Paused and Burst last a random number of updates and then
    ''' return to Normal.
    ''' </summary>
    Public Enum bMoveMode
        Normal
        Paused
        Burst
    End Enum

    ''' <summary>
    ''' Chooses which edges reverse an obstacle: Vertical checks top and bottom and flips Y
    ''' velocity, Horizontal checks left and right and flips X velocity. Obstacles get velocity on
    ''' their own axis only.
    ''' </summary>
    Public Enum oMoveType
        Vertical
        Horizontal

    End Enum

    Dim player, ball, bucket As Entity
    ''' <summary>
    ''' obstacles, obstacleLanes, obstacleVel and obstacleMoveTypes are parallel by index.
    ''' obstacleLanes holds each obstacle's whole travel lane: a full-height strip for vertical
    ''' movers and a full-width strip for horizontal ones. Only SpawnBall reads it, to keep a new
    ''' ball out of that lane.
    ''' </summary>
    Dim obstacles, obstacleLanes As New List(Of Entity)
    Dim obstacleVel As New List(Of PointF)
    Dim obstacleMoveTypes As New List(Of oMoveType)
    ''' <summary>
    ''' While true the ball is pinned to the player each update and skips physics, pickup and bucket
    ''' tests; an enemy touching the player clears it.
    ''' </summary>
    Dim hasBall As Boolean = False
    ''' <summary>
    ''' Pixels per update, added to the ball position on every update in which the ball is not held,
    ''' whether or not it is in flight.
    ''' </summary>
    Dim ballVX, ballVY As Single
    ''' <summary>
    ''' Both count down by one per update. Throws set each to 15, so a new throw and a re-pickup are
    ''' blocked for half a second at 30 updates per second; an enemy steal sets pickupCooldown to
    ''' 30.
    ''' </summary>
    Dim throwCooldown, pickupCooldown As Integer
    Const SAFE_FRAMES = 20 ' starting period of safety
    ''' <summary>
    ''' A centred catch refills comboDecayFramesLeft to this value and UpdateGame subtracts one per
    ''' update, so 1800 updates at the 30-per-second fixed step give 60 seconds before an idle combo
    ''' clears.
    ''' </summary>
    Const COMBO_DECAY_MAX_FRAMES = 60 * 30 ' 1 sec = 60 frames

    Dim score As Integer = 0
    Dim combo As Integer = 0
    Dim timeLeft As Integer = 180 ' 3 minutes

    Dim comboDecayFramesLeft As Integer = 0
    ''' <summary>
    ''' Holds 0, 5 or 10 so each milestone bonus in HandleComboMilestones pays once per combo run;
    ''' every path that clears combo also clears this.
    ''' </summary>
    Dim lastComboMilestone As Integer = 0
    Dim bucketSpeed As Single = 2.5
    ''' <summary>
    ''' GameLoopIdle runs UpdateGame once for each 1/30 second of real time that has built up, so
    ''' every counter named in frames counts these fixed steps, not paint calls.
    ''' </summary>
    Const FIXED_STEP As Double = 1 / 30 ' 30 FPS fixed update
    Const THROW_SPEED As Single = 12.0F
    ''' <summary>
    ''' After an obstacle bounce the ball is moved this far along the surface normal so it is less
    ''' likely to register the same obstacle on the next update.
    ''' </summary>
    Const EPSILON As Single = 0.1F
    Dim rng As New Random()
    ''' <summary>
    ''' Fires Countdown every 1000 ms on the UI thread, so Countdown never runs at the same time as
    ''' UpdateGame or OnPaint. It is stopped while paused and at game over.
    ''' </summary>
    Dim secondTimer As New Timer()

    ''' <summary>
    ''' Set by OnKeyDown and cleared by OnKeyUp, so a held key moves the player every update;
    ''' opposite keys cancel out, and two perpendicular keys move 6.75 px on each axis.
    ''' </summary>
    Dim moveUp, moveDown, moveLeft, moveRight As Boolean
    Private gameClock As New Stopwatch()
    ''' <summary>
    ''' Stopwatch reading at the previous GameLoopIdle call; resetting it on resume or restart keeps
    ''' paused time from being replayed as a burst of updates.
    ''' </summary>
    Private lastTime As Long
    Private accumulator As Double = 0.0

    Dim currentBallType As BallType = BallType.Normal
    ''' <summary>
    ''' Set to TIMED_BALL_MAX_FRAMES when a Timed ball spawns and to 0 for other types; it counts
    ''' down only while a Timed ball is not held.
    ''' </summary>
    Dim timedBallFramesLeft As Integer = 0

    ' REWARD SYSTEM VARIABLES
    Dim slowMoActive As Boolean = False
    ''' <summary>
    ''' Slow motion scales bucket phase, obstacle and enemy movement by SLOWMO_FACTOR, so an
    ''' obstacle at 2 px per update moves 0.8; the ball and player keep full speed.
    ''' </summary>
    Dim slowMoFramesLeft As Integer = 0
    Dim magnetActive As Boolean = False
    Dim magnetFramesLeft As Integer = 0
    Dim tripleScoreActive As Boolean = False
    Dim tripleScoreFramesLeft As Integer = 0
    Dim autoAimActive As Boolean = False
    ''' <summary>
    ''' Counts throws, not updates: each mouse or Space throw made while active uses one, and the
    ''' flag clears when it reaches zero.
    ''' </summary>
    Dim autoAimThrowsLeft As Integer = 0

    Const SLOWMO_DURATION_FRAMES = 180  ' 3 seconds
    Const SLOWMO_FACTOR = 0.4F
    Const MAGNET_DURATION_FRAMES = 180  ' 3 seconds
    Const MAGNET_RANGE = 120.0F
    ''' <summary>
    ''' Pull added to ball velocity is (1 - distance / MAGNET_RANGE) * MAGNET_STRENGTH per update;
    ''' at 60 px from the bucket centre that is 0.5 * 0.15 = 0.075 px per update, falling to zero at
    ''' 120 px.
    ''' </summary>
    Const MAGNET_STRENGTH = 0.15F
    Const TRIPLE_SCORE_DURATION_FRAMES = 180' 3 seconds
    Const AUTOAIM_THROWS = 3
    ''' <summary>
    ''' Mouse throws blend 25% of the direction to the bucket into the clicked direction;
    ''' ThrowStraight ignores this and aims fully at the bucket.
    ''' </summary>
    Const AUTOAIM_STRENGTH = 0.25F
    ''' <summary>
    ''' At 30 updates per second, 900 is 30 seconds of ball time.
    ''' </summary>
    Const TIMED_BALL_MAX_FRAMES = 60 * 15 '15 sec

    ''' <summary>
    ''' Added to ballVY each update only while the ball is in flight: Normal and Timed use 0.175,
    ''' Heavy 0.175 * 0.8 = 0.14, and Bouncy 0.175 * 0.4 = 0.07.
    ''' </summary>
    Const BALL_GRAVITY = 0.175F
    Const HEAVY_GRAVITY_MULT = 0.8F
    Const BOUNCY_GRAVITY_MULT = 0.4F


    ' Difficulty increase timer
    Dim difficultyTimer As Integer = 0
    ''' <summary>
    ''' A difficulty step happens each time difficultyTimer reaches a multiple of 300 updates, every
    ''' 10 seconds at 30 updates per second; OnPaint shows difficultyTimer \ 300 as the level.
    ''' </summary>
    Const DIFFICULTY_STEP_FRAMES = 60 * 5  ' every 5 seconds

    ' Obstacle spawn tracking
    Dim nextObstacleTime As Integer = 150 ' first obstacle at 2:30 remaining
    ''' <summary>
    ''' Countdown lowers nextObstacleTime by this after each spawn attempt, so attempts fall at 150,
    ''' 135, ... 15 seconds remaining, ten per round.
    ''' </summary>
    Const OBSTACLE_TIME_STEP = 15        ' every 15 sec
    ''' <summary>
    ''' Not a Const because Countdown negates it at each round end. At 0.1125 an obstacle speed of
    ''' 2.0 becomes 2.225 at a difficulty step; after negation the factor is 0.8875, giving 1.775.
    ''' </summary>
    Dim OBSTACLE_SPEED_SCALE As Single = 0.1125F    ' multiplier per difficulty step
    Dim MAX_OBSTACLES As Integer = 8
    ''' <summary>
    ''' Lost on ball loss, Timed ball expiry and, from the second round on, obstacle or enemy
    ''' contact; Countdown adds 3 at each round end.
    ''' </summary>
    Dim lives As Integer = 3

    ' ===== Bucket Size System =====
    Const BASE_BUCKET_HEIGHT = 90
    ''' <summary>
    ''' UpdateGame sets bucket.H = max(35, 90 - (score \ 2) * 2) every update. Score 10 gives 80 and
    ''' score 55 gives 36; score 56 would give 34, so the floor of 35 applies.
    ''' </summary>
    Const MIN_BUCKET_HEIGHT = 35
    Const SCORE_PER_BUCKET_SHRINK = 2
    Const BUCKET_SHRINK_STEP = 2
    Const MAX_LIVES = 3

    ' ===== Bucket Movement System =====
    Dim bucketBaseY As Single
    Dim bucketAmplitude As Single = 272.0F
    ''' <summary>
    ''' Radians added to bucketPhase per Normal-mode update before slow motion. At 0.015 a full sine
    ''' cycle takes about 419 updates, roughly 14 seconds; each difficulty step adds 0.002.
    ''' </summary>
    Dim bucketFrequency As Single = 0.015F
    Dim bucketPhase As Single = 0.0F
    Dim bucketMoveMode As bMoveMode = bMoveMode.Normal

    Dim bucketModeFramesLeft As Integer

    ''' <summary>
    ''' Random.Next excludes its upper bound, so pauses last 20 to 59 updates and bursts 30 to 79.
    ''' </summary>
    Const BUCKET_PAUSE_MIN = 20      ' ~0.33 seconds
    Const BUCKET_PAUSE_MAX = 60
    Const BUCKET_BURST_MIN = 30
    Const BUCKET_BURST_MAX = 80
    Const BUCKET_BURST_MULTIPLIER = 2.5F
    ''' <summary>
    ''' Tested once per update only in Normal mode, so a pattern starts on average after about 1 /
    ''' 0.0075 ≈ 133 updates, roughly 4.4 seconds.
    ''' </summary>
    Const BUCKET_PATTERN_CHANCE = 0.0075F ' per frame (less common)
    ' ===== Bounce Tracking =====
    Dim bounceCount As Integer = 0
    ''' <summary>
    ''' RegisterBounce compares frameCounter with this and skips bounces fewer than 2 updates after
    ''' the last counted one.
    ''' </summary>
    Dim lastBounceFrame As Integer = 0

    ' ===== Frame Counter =====
    Dim frameCounter As Integer = 0

    ' ===== Ball Flashing (Timed Ball) =====
    Const TIMED_FLASH_START_FRAMES = 90
    ''' <summary>
    ''' Visibility of a Timed ball during its last TIMED_FLASH_START_FRAMES updates; UpdateGame
    ''' flips it and OnPaint draws the ball only while it is True.
    ''' </summary>
    Dim timedFlashToggle As Boolean = True

    ' ===== Combo Meter Pulse =====
    Dim comboPulseFrame As Integer = 0

    ' ===== Game Phase Flag =====
    Dim ballInFlight As Boolean = False

    Const COMBO_METER_WIDTH = 110
    Const COMBO_METER_HEIGHT = 14
    Const COMBO_METER_X = 10
    Const COMBO_METER_Y = 200

    ' --- Obstacle Durability ---
    Dim obstacleHP As New List(Of Integer)
    ''' <summary>
    ''' Parallel to obstacles by index. Unbreakable obstacles store 999, and their HP never drops
    ''' because damage is applied only when obstacleBreakable is True.
    ''' </summary>
    Dim obstacleMaxHP As New List(Of Integer)
    Dim obstacleBreakable As New List(Of Boolean)

    ' Constants for obstacle HP
    Const BREAKABLE_MIN_HP = 2
    ''' <summary>
    ''' Used with Random.Next(min, max + 1), so breakable obstacles get 2, 3 or 4 HP.
    ''' </summary>
    Const BREAKABLE_MAX_HP = 4

    ' Enemies
    Dim enemies As New List(Of Entity)
    ''' <summary>
    ''' Parallel to enemies by index. Each enemy moves ENEMY_SPEED on both axes, a diagonal speed of
    ''' about 2.83 px per update before slow motion.
    ''' </summary>
    Dim enemyVel As New List(Of PointF)
    Const ENEMY_SIZE = 26
    Const ENEMY_SPEED = 2.0F

    ' --- Throw Animation ---
    Dim isThrowing As Boolean = False
    Dim throwAnimFrame As Integer = 0
    Const THROW_ANIM_FRAMES = 8

    ' --- Bucket Shake (on successful catch) ---
    Dim bucketShakeFramesLeft As Integer = 0
    Dim bucketShakeOffset As Single = 0.0F
    Const BUCKET_SHAKE_FRAMES = 15
    Const BUCKET_SHAKE_STRENGTH = 6.0F

    ' --- Bucket Dust Particles ---
    Const DUST_LIFE = 18
    Const DUST_GRAVITY = 0.15F

    Dim dustParticles As New List(Of DustParticle)
    Public Structure DustParticle
        Public X, Y As Single
        Public VX, VY As Single
        Public Life As Integer
        Public Size As Integer
    End Structure


    ' --- Coin Sparkle Particles ---
    Const SPARKLE_LIFE = 20
    Const SPARKLE_GRAVITY = 0.2F


    Public Structure Sparkle
        Public X, Y As Single
        Public VX, VY As Single
        Public Life As Integer
        Public Size As Integer
    End Structure


    Dim sparkles As New List(Of Sparkle)
    ' --- Ball Trail ---
    Const BALL_TRAIL_MAX = 12
    ''' <summary>
    ''' Trail points start at alpha 180 and lose 22 per update, including the update that adds them,
    ''' so each survives eight decrements (180 - 8 * 22 = 4) and is removed on the ninth.
    ''' </summary>
    Const BALL_TRAIL_FADE = 22
    ''' <summary>
    ''' Points are added only while ball speed is at least 8 px per update; a straight Heavy throw
    ''' at sqrt(7² + 2²) ≈ 7.3 leaves no trail.
    ''' </summary>
    Const BALL_TRAIL_SPEED_THRESHOLD = 8.0F
    ''' <summary>
    ''' Both velocity components are multiplied by the type's factor each update in flight. A Normal
    ''' ball at 12 px per update slows to about 12 * 0.995^100 ≈ 7.3 after 100 updates with no other
    ''' forces.
    ''' </summary>
    Const BALL_DRAG_NORMAL = 0.995F
    Const BALL_DRAG_HEAVY = 0.992F
    Const BALL_DRAG_BOUNCY = 0.998F
    Const BALL_DRAG_TIMED = 0.996F
    ''' <summary>
    ''' A component whose magnitude drops below this is set to zero, so a decaying ball comes to
    ''' rest instead of creeping.
    ''' </summary>
    Const BALL_STOP_EPSILON = 0.03F
    Public Structure TrailPoint
        Public X, Y As Single
        Public Alpha As Integer
    End Structure
    Dim ballTrail As New List(Of TrailPoint)

    ' --- Combo Burst Glow ---
    Const GLOW_LIFE = 20

    Public Structure GlowParticle
        Public X, Y As Single
        Public VX, VY As Single
        Public Life As Integer
        Public Radius As Single
        Public Alpha As Integer
    End Structure

    Dim glowParticles As New List(Of GlowParticle)

    ''' <summary>
    ''' False during the first round. Countdown sets it True when the first round's clock runs out,
    ''' and only then do obstacle and enemy contacts cost lives; before that they only block the
    ''' player or steal the ball.
    ''' </summary>
    Dim gamePhase As Boolean = False
    Dim playerDamageCooldown As Integer = 0
    ''' <summary>
    ''' After a hit, contact damage is ignored for 30 updates, one second at 30 updates per second,
    ''' and OnPaint blinks the player meanwhile.
    ''' </summary>
    Const PLAYER_DAMAGE_COOLDOWN_FRAMES = 30

    ''' <summary>
    ''' Entities and obstacles must exist before SpawnBall and SpawnEnemy run, since both test
    ''' positions against them; the timer and idle loop are hooked last so no update sees a
    ''' half-built state.
    ''' </summary>
    Sub New()
        InitializeComponent()

        ' Drawing goes to an off-screen buffer first, so clearing and redrawing every frame does
        ' not flicker.
        DoubleBuffered = True ' very important
        ' Width and Height size the whole window including borders; all gameplay bounds use
        ' ClientSize, the smaller drawable area.
        Width = 900
        Height = 650
        Text = "Perfect Center Bucket - Skill Is the Only Shortcut"

        ' optional: reduce flicker further
        SetStyle(ControlStyles.OptimizedDoubleBuffer Or
         ControlStyles.AllPaintingInWmPaint Or
         ControlStyles.UserPaint, True)
        UpdateStyles()

        StartPosition = FormStartPosition.CenterScreen
        Me.Icon = My.Resources.BUCKET
        player = New Entity With {.X = 100, .Y = 200, .W = 30, .H = 30}
        bucket = New Entity With {.X = 840, .Y = 150, .W = 30, .H = 90}
        ' UpdateGame recomputes bucketBaseY from the client height every update, so this value
        ' lasts only until the first update.
        bucketBaseY = bucket.Y

        ' Each starting obstacle adds one matching entry to obstacles, obstacleVel, obstacleLanes
        ' and obstacleMoveTypes.
        obstacles.Add(New Entity With {.X = 300, .Y = 120, .W = 30, .H = 200})
        obstacleVel.Add(New PointF(0, 2.0F))
        obstacleLanes.Add(New Entity With {.X = 300, .Y = 0, .W = 30, .H = 650})
        obstacleMoveTypes.Add(oMoveType.Vertical)
        ' Starting obstacles are breakable with 3 HP, so a Heavy ball (2 damage) breaks one on its
        ' second hit and the other types on their third.
        obstacleHP.Add(3)
        obstacleMaxHP.Add(3)
        obstacleBreakable.Add(True)

        obstacles.Add(New Entity With {.X = 500, .Y = 50, .W = 30, .H = 150})
        obstacleVel.Add(New PointF(0, -2.0F))
        obstacleLanes.Add(New Entity With {.X = 500, .Y = 0, .W = 30, .H = 650})
        obstacleMoveTypes.Add(oMoveType.Vertical)
        obstacleHP.Add(3)
        obstacleMaxHP.Add(3)
        obstacleBreakable.Add(True)

        ' SpawnBall reads player, bucket and obstacleLanes, so it must run after they exist.
        SpawnBall()
        ' SpawnEnemy keeps retrying until it finds a spot clear of obstacles, the player and the
        ' bucket.
        For i = 0 To 2
            SpawnEnemy()
        Next


        secondTimer.Interval = 1000
        AddHandler secondTimer.Tick, AddressOf Countdown
        secondTimer.Start()

        gameClock.Start()
        lastTime = gameClock.ElapsedMilliseconds
        ' GameLoopIdle runs on each Idle event; its Invalidate causes a repaint, after which the
        ' message queue empties again and Idle is raised again, which keeps the loop going.
        AddHandler Application.Idle, AddressOf GameLoopIdle

    End Sub
    ''' <summary>
    ''' Rebuilds the starting state. All parallel obstacle lists are cleared together before the two
    ''' starting obstacles are re-added, so indices stay aligned, and the ball is spawned only after
    ''' player, bucket and lanes exist, as in the constructor.
    ''' </summary>
    Private Sub RestartGame()
        ' Reset lists
        obstacles.Clear()
        obstacleLanes.Clear()
        obstacleVel.Clear()
        obstacleMoveTypes.Clear()
        glowParticles.Clear()
        obstacleHP.Clear()
        obstacleMaxHP.Clear()
        obstacleBreakable.Clear()

        enemies.Clear()
        enemyVel.Clear()
        dustParticles.Clear()
        sparkles.Clear()
        ballTrail.Clear()

        ' Reset ball, player, bucket
        hasBall = False
        ballVX = 0
        ballVY = 0
        throwCooldown = 0
        pickupCooldown = 0

        ' Reset lives, score, combo
        lives = 3
        score = 0
        combo = 0
        comboDecayFramesLeft = 0
        lastComboMilestone = 0
        timeLeft = 180

        ' Reset bucket speed
        bucketSpeed = 2.5F

        ' Reset movement
        moveUp = False
        moveDown = False
        moveLeft = False
        moveRight = False

        ' Reset timer and game clock
        lastTime = 0
        accumulator = 0

        ' Reset ball type
        currentBallType = BallType.Normal

        ' Reset game state
        cGameState = GameState.Running

        ' Reset timed ball
        timedBallFramesLeft = 0

        ' Reset combo rewards
        slowMoActive = False
        slowMoFramesLeft = 0
        magnetActive = False
        magnetFramesLeft = 0
        tripleScoreActive = False
        tripleScoreFramesLeft = 0
        autoAimActive = False
        autoAimThrowsLeft = 0

        ' Reset difficulty
        difficultyTimer = 0
        nextObstacleTime = 150

        ' Reset bucket movement
        bucketAmplitude = 272
        bucketFrequency = 0.015F
        bucketPhase = 0
        bucketMoveMode = bMoveMode.Normal
        bucketModeFramesLeft = 0

        ' Reset bounces and frame counter
        bounceCount = 0
        lastBounceFrame = 0
        frameCounter = 0

        ' Reset combo pulse
        timedFlashToggle = True
        comboPulseFrame = 0

        ' Reset ball flight
        ballInFlight = False

        ' Reset throwing animation
        isThrowing = False
        throwAnimFrame = 0

        ' Reset bucket shake
        bucketShakeFramesLeft = 0
        bucketShakeOffset = 0

        ' Back to first-round rules, in which obstacle and enemy contact costs no lives.
        gamePhase = False

        ' Re-initialize obstacles
        MAX_OBSTACLES = 8
        OBSTACLE_SPEED_SCALE = 0.1125F

        player = New Entity With {.X = 100, .Y = 200, .W = 30, .H = 30}
        bucket = New Entity With {.X = 840, .Y = 150, .W = 30, .H = 90}
        bucketBaseY = bucket.Y

        obstacles.Add(New Entity With {.X = 300, .Y = 120, .W = 30, .H = 200})
        obstacleVel.Add(New PointF(0, 2.0F))
        obstacleLanes.Add(New Entity With {.X = 300, .Y = 0, .W = 30, .H = 650})
        obstacleMoveTypes.Add(oMoveType.Vertical)
        obstacleHP.Add(3)
        obstacleMaxHP.Add(3)
        obstacleBreakable.Add(True)

        obstacles.Add(New Entity With {.X = 500, .Y = 50, .W = 30, .H = 150})
        obstacleVel.Add(New PointF(0, -2.0F))
        obstacleLanes.Add(New Entity With {.X = 500, .Y = 0, .W = 30, .H = 650})
        obstacleMoveTypes.Add(oMoveType.Vertical)
        obstacleHP.Add(3)
        obstacleMaxHP.Add(3)
        obstacleBreakable.Add(True)

        SpawnBall()
        For i = 0 To 2
            SpawnEnemy()
        Next

        ' Re-attach timer tick and restart
        RemoveHandler secondTimer.Tick, AddressOf Countdown 'avoids registering the handler twice
        AddHandler secondTimer.Tick, AddressOf Countdown
        ' Remove-then-add leaves exactly one Countdown handler attached whether or not it already
        ' was; RemoveHandler does nothing when the handler is absent.
        secondTimer.Start()

        ' Reset game clock
        gameClock.Restart()
        ' Restart zeroes elapsed time, and matching lastTime to it keeps the next delta small.
        lastTime = gameClock.ElapsedMilliseconds
    End Sub


    ''' <summary>
    ''' One fixed 1/30-second step. In order it handles cooldowns and difficulty, bucket size,
    ''' player movement with obstacle and enemy contact, bucket, obstacle and enemy motion, ball
    ''' physics and magnet, pickup and collisions, catch and loss scoring, Timed ball expiry, reward
    ''' and combo timers, animations and particles. Any branch that ends the game calls RestartGame
    ''' and exits at once so no later step touches the reset state.
    ''' </summary>
    Private Sub UpdateGame()
        ' Tick down player damage cooldown
        If playerDamageCooldown > 0 Then
            playerDamageCooldown -= 1
        End If

        frameCounter += 1

        ' Increase difficulty
        difficultyTimer += 1

        ' True at difficultyTimer 300, 600, 900 and so on. With the positive scale an obstacle at
        ' (0, 2.0) becomes (0, 2.225), then (0, 2.475) at the next step.
        If difficultyTimer Mod DIFFICULTY_STEP_FRAMES = 0 Then
            ' Gradual speed scaling (%-based, combo-like)
            For i = 0 To obstacleVel.Count - 1
                obstacleVel(i) = New PointF(
        obstacleVel(i).X * (1.0F + OBSTACLE_SPEED_SCALE),
        obstacleVel(i).Y * (1.0F + OBSTACLE_SPEED_SCALE)
    )
            Next

        End If

        ' Shrink bucket at higher score thresholds
        Dim bucketShrinkSteps = score \ SCORE_PER_BUCKET_SHRINK
        Dim newBucketHeight = BASE_BUCKET_HEIGHT - (bucketShrinkSteps * BUCKET_SHRINK_STEP)
        bucket.H = Math.Max(MIN_BUCKET_HEIGHT, newBucketHeight)

        Const PLAYER_SPEED As Single = 6.75
        ' Saved so a damaging hit or an enemy contact can undo this update's movement.
        Dim prevX As Single = player.X
        Dim prevY As Single = player.Y

        If moveUp Then player.Y -= PLAYER_SPEED
        If moveDown Then player.Y += PLAYER_SPEED
        If moveLeft Then player.X -= PLAYER_SPEED
        If moveRight Then player.X += PLAYER_SPEED
        ' The player moves first and is then pushed out of each obstacle it overlaps, so obstacles
        ' block the player in every round.
        For Each o As Entity In obstacles
            If player.Rect.IntersectsWith(o.Rect) Then
                ' Damage needs the second round or later and an expired damage cooldown; the
                ' cooldown stops one long overlap from draining several lives.
                If gamePhase AndAlso playerDamageCooldown = 0 Then
                    lives -= 1
                    playerDamageCooldown = PLAYER_DAMAGE_COOLDOWN_FRAMES
                    combo = 0
                    glowParticles.Clear()

                    comboDecayFramesLeft = 0
                    lastComboMilestone = 0

                    ' The timer is stopped and Paused keeps GameLoopIdle from running updates
                    ' while the message box is open; RestartGame then sets Running again, and Exit
                    ' Sub stops this update from continuing on the reset state.
                    If lives <= 0 Then
                        secondTimer.Stop()
                        cGameState = GameState.Paused
                        MessageBox.Show($"Game Over{vbCrLf}Score: {score}", "Perfect Center Bucket")
                        RestartGame()
                        Exit Sub
                    End If
                    ' The position is rolled back only on a damaging hit; the push-out below still
                    ' runs in case the moving obstacle overlaps the old position.
                    player.X = prevX
                    player.Y = prevY
                End If

                ' Push player out of the obstacle
                Dim overlapX1 = player.X + player.W - o.X
                Dim overlapX2 = o.X + o.W - player.X
                Dim overlapY1 = player.Y + player.H - o.Y
                Dim overlapY2 = o.Y + o.H - player.Y

                Dim minOverlapX = Math.Min(overlapX1, overlapX2)
                Dim minOverlapY = Math.Min(overlapY1, overlapY2)

                If minOverlapX < minOverlapY Then
                    ' Horizontal collision
                    If overlapX1 < overlapX2 Then
                        player.X -= overlapX1
                    Else
                        player.X += overlapX2
                    End If
                Else
                    ' Vertical collision
                    If overlapY1 < overlapY2 Then
                        player.Y -= overlapY1
                    Else
                        player.Y += overlapY2
                    End If
                End If
            End If
        Next

        ' Ball steal logic
        For Each e As Entity In enemies
            If player.Rect.IntersectsWith(e.Rect) Then
                If gamePhase AndAlso playerDamageCooldown = 0 Then
                    lives -= 1
                    playerDamageCooldown = PLAYER_DAMAGE_COOLDOWN_FRAMES
                    combo = 0
                    glowParticles.Clear()

                    comboDecayFramesLeft = 0
                    lastComboMilestone = 0

                    If lives <= 0 Then
                        secondTimer.Stop()
                        cGameState = GameState.Paused
                        MessageBox.Show($"Game Over{vbCrLf}Score: {score}", "Perfect Center Bucket")
                        RestartGame()
                        Exit Sub
                    End If

                End If
                ' The ball is dropped at the enemy's centre, at rest and out of flight; a
                ' pickupCooldown of 30 stops the player from grabbing it straight back, and the
                ' combo is lost.
                If hasBall Then

                    hasBall = False
                    ballInFlight = False
                    ball.X = CSng(e.X + e.W / 2 - ball.W / 2)
                    ball.Y = CSng(e.Y + e.H / 2 - ball.H / 2)
                    ballVX = 0
                    ballVY = 0
                    pickupCooldown = 30
                    combo = 0
                    glowParticles.Clear()

                    comboDecayFramesLeft = 0
                    lastComboMilestone = 0
                    ballTrail.Clear()

                End If


                player.X = prevX
                player.Y = prevY
                ' Bounce enemy off player
                Dim idx = enemies.IndexOf(e)
                If idx >= 0 Then
                    enemyVel(idx) = New PointF(-enemyVel(idx).X, -enemyVel(idx).Y)
                End If
                Exit For
            End If
        Next

        If throwCooldown > 0 Then throwCooldown -= 1
        If pickupCooldown > 0 Then pickupCooldown -= 1

        Dim maxY As Single = Me.ClientSize.Height - bucket.H

        ' --- Bucket vertical size/amplitude must change with difficulty ---
        ' --- Bucket vertical motion recalculated safely ---
        If difficultyTimer Mod DIFFICULTY_STEP_FRAMES = 0 Then
            bucketAmplitude += 10.0F
            bucketFrequency += 0.002F
        End If

        ' Centring the motion at maxY / 2 with amplitude maxY / 2 - 10 keeps the bucket top
        ' between 10 and maxY - 10. Example: client height 600 and bucket height 90 give maxY 510,
        ' base 255 and amplitude 245, so Y runs from 10 to 500.
        bucketBaseY = maxY / 2
        bucketAmplitude = (maxY / 2) - 10

        Dim currentSpeedScale As Single = If(slowMoActive, SLOWMO_FACTOR, 1.0F)

        ' --- Bucket Movement Modes ---
        If bucketMoveMode = bMoveMode.Normal AndAlso rng.NextDouble() < BUCKET_PATTERN_CHANCE Then
            If rng.Next(2) = 0 Then
                bucketMoveMode = bMoveMode.Paused
                bucketModeFramesLeft = rng.Next(BUCKET_PAUSE_MIN, BUCKET_PAUSE_MAX)
            Else
                bucketMoveMode = bMoveMode.Burst
                bucketModeFramesLeft = rng.Next(BUCKET_BURST_MIN, BUCKET_BURST_MAX)
            End If
        End If

        Dim bucketSpeedScale As Single = bucketFrequency * currentSpeedScale

        Select Case bucketMoveMode
            Case bMoveMode.Paused
                bucketModeFramesLeft -= 1
                If bucketModeFramesLeft <= 0 Then bucketMoveMode = bMoveMode.Normal
            Case bMoveMode.Burst
                bucketPhase += bucketSpeedScale * BUCKET_BURST_MULTIPLIER
                bucketModeFramesLeft -= 1
                If bucketModeFramesLeft <= 0 Then bucketMoveMode = bMoveMode.Normal
            Case Else
                bucketPhase += bucketSpeedScale
        End Select

        bucket.Y = bucketBaseY + CSng(Math.Sin(bucketPhase) * bucketAmplitude)


        ' Obstacle movement
        For i = 0 To obstacles.Count - 1
            Dim o = obstacles(i)
            Dim v = obstacleVel(i)
            Dim moveType = obstacleMoveTypes(i)
            o.X += v.X * currentSpeedScale
            o.Y += v.Y * currentSpeedScale

            ' Bounce on screen edges
            Select Case moveType
                Case oMoveType.Vertical
                    ' Only the axis matching the move type is tested, and the position is not
                    ' clamped, so an obstacle past an edge returns through the reversed velocity
                    ' on later updates.
                    If o.Y < 0 OrElse o.Y + o.H > ClientSize.Height Then
                        v.Y *= -1
                    End If
                Case oMoveType.Horizontal
                    If o.X < 0 OrElse o.X + o.W > ClientSize.Width Then
                        v.X *= -1
                    End If
            End Select

            obstacles(i) = o
            obstacleVel(i) = v
        Next

        ' Enemy movement and bounce
        For i = 0 To enemies.Count - 1
            Dim e = enemies(i)
            Dim v = enemyVel(i)
            e.X += v.X * currentSpeedScale
            e.Y += v.Y * currentSpeedScale

            If e.X < 0 OrElse e.X + e.W > ClientSize.Width Then v.X = -v.X
            If e.Y < 0 OrElse e.Y + e.H > ClientSize.Height Then v.Y = -v.Y

            enemies(i) = e
            enemyVel(i) = v
        Next
    '----------Ball movements-------------
        If hasBall Then

            ' A carried ball sits 8 px inside the player's top-left corner; both the 14 px ball
            ' and the 20 px Heavy ball stay within the 30 px player.
            ball.X = player.X + 8
            ball.Y = player.Y + 8

        Else
            ' ballInFlight is True from a throw until the ball is picked up, stopped by an enemy,
            ' lost, caught or respawned; gravity, drag, obstacle collisions, the trail and combo
            ' glow apply only while it is set.
            If ballInFlight Then
                Dim gravity As Single = BALL_GRAVITY

                Select Case currentBallType

                    Case BallType.Heavy
                        gravity *= HEAVY_GRAVITY_MULT

                    Case BallType.Bouncy
                        gravity *= BOUNCY_GRAVITY_MULT

                End Select

                ballVY += gravity
            End If

            ' ----- Horizontal / Stopping Physics -----
            If ballInFlight Then
                Dim drag As Single = BALL_DRAG_NORMAL

                Select Case currentBallType
                    Case BallType.Heavy
                        drag = BALL_DRAG_HEAVY
                    Case BallType.Bouncy
                        drag = BALL_DRAG_BOUNCY
                    Case BallType.Timed
                        drag = BALL_DRAG_TIMED
                End Select

                ballVX *= drag
                ballVY *= drag

                If Math.Abs(ballVX) < BALL_STOP_EPSILON Then ballVX = 0
                If Math.Abs(ballVY) < BALL_STOP_EPSILON Then ballVY = 0
            End If

            ' ----- Apply velocity -----
            ball.X += ballVX
            ' Runs whenever the ball is not held, so a resting ball still drifts if the magnet has
            ' given it velocity.
            ball.Y += ballVY

        End If

        ' The magnet acts on any ball not held, in flight or resting; the lower distance bound
        ' below avoids dividing by a near-zero length when the ball is already at the centre.
        If magnetActive AndAlso Not hasBall Then
            Dim bx = ball.X + ball.W / 2
            Dim by = ball.Y + ball.H / 2
            Dim cx = bucket.X + bucket.W / 2
            Dim cy = bucket.Y + bucket.H / 2

            Dim dx = cx - bx
            Dim dy = cy - by
            Dim dist = Math.Sqrt(dx * dx + dy * dy)

            If dist > 1 AndAlso dist < MAGNET_RANGE Then
                dx /= dist
                dy /= dist

                Dim pull = (1.0 - dist / MAGNET_RANGE) * MAGNET_STRENGTH
                ballVX += dx * pull
                ballVY += dy * pull
            End If
        End If

        ' Ball pickup
        If Not hasBall AndAlso pickupCooldown = 0 AndAlso ball.Rect.IntersectsWith(player.Rect) Then
            ' pickupCooldown stops a just-thrown ball, which starts next to the player, from being
            ' caught again at once. Picking up resets bounceCount, so bounce bonuses count only
            ' within one throw.
            hasBall = True
            ballVX = 0
            ballVY = 0
            bounceCount = 0
            ballInFlight = False
            ballTrail.Clear()

        End If

        ' Enemies bounce ball
        For Each e As Entity In enemies
            ' An enemy touching a flying ball stops it dead and ends its flight; the ball then
            ' lies where it stopped until picked up, and the combo is lost.
            If Not hasBall AndAlso ballInFlight AndAlso ball.Rect.IntersectsWith(e.Rect) Then
                ball.X -= 10 ' give player a second chance to see what is happening and get the ball back
                ballVX = 0
                ballVY = 0
                ballInFlight = False
                ballTrail.Clear()
                combo = 0
                glowParticles.Clear()

                comboDecayFramesLeft = 0
                lastComboMilestone = 0
                Exit For
            End If
        Next

        ' Ball-obstacle collision
        For i = obstacles.Count - 1 To 0 Step -1
            ' Iterates from the end because a broken obstacle is removed from all seven parallel
            ' lists at index i; counting downward keeps the remaining lower indices valid.
            Dim o As Entity = obstacles(i)

            If ballInFlight AndAlso ball.Rect.IntersectsWith(o.Rect) Then

                ' Heavy does 2 damage and every other type 1. Each hit scores 2 and a break adds
                ' 10, so a Heavy ball breaking a 3 HP obstacle in two hits earns 2 + 2 + 10 = 14.
                ' A breaking hit skips the reflection, so the ball carries straight on.
                If obstacleBreakable(i) Then
                    ' breakable
                    Dim damage As Integer = 1
                    If currentBallType = BallType.Heavy Then damage = 2
                    If currentBallType = BallType.Bouncy Then damage = 1
                    obstacleHP(i) -= damage
                    score += 2

                    If obstacleHP(i) <= 0 Then
                        obstacles.RemoveAt(i)
                        obstacleVel.RemoveAt(i)
                        obstacleMoveTypes.RemoveAt(i)
                        obstacleLanes.RemoveAt(i)
                        obstacleHP.RemoveAt(i)
                        obstacleMaxHP.RemoveAt(i)
                        obstacleBreakable.RemoveAt(i)
                        score += 10
                        Continue For
                    End If

                End If

                ' ---- REFLECT OFF OBSTACLE ----
                Dim overlapX As Single = Math.Min(ball.X + ball.W, o.X + o.W) - Math.Max(ball.X, o.X)
                Dim overlapY As Single = Math.Min(ball.Y + ball.H, o.Y + o.H) - Math.Max(ball.Y, o.Y)

                Dim normal As PointF

                If overlapX < overlapY Then
                    ' Horizontal collision
                    If ball.X + ball.W / 2 < o.X + o.W / 2 Then
                        ' The normal points out of the obstacle toward the ball's side, and the
                        ' ball is pushed back out along it by the overlap.
                        normal = New PointF(-1, 0)
                        ball.X -= overlapX ' Push ball out
                    Else
                        normal = New PointF(1, 0)
                        ball.X += overlapX ' Push ball out
                    End If
                Else
                    ' Vertical collision
                    If ball.Y + ball.H / 2 < o.Y + o.H / 2 Then
                        normal = New PointF(0, -1)
                        ball.Y -= overlapY
                    Else
                        normal = New PointF(0, 1)
                        ball.Y += overlapY
                    End If
                End If

                ' Reflect negates the velocity component along the normal. Example: velocity (12,
                ' 3) against normal (-1, 0) gives a dot product of -12 and a result of (-12, 3).
                Dim v = New PointF(ballVX, ballVY)
                Dim rv = Reflect(v, normal)

                ' Apply bounce loss + type scaling
                Dim bounceScale = 0.98F
                If currentBallType = BallType.Heavy Then bounceScale = 0.95F
                If currentBallType = BallType.Bouncy Then bounceScale = 1.02F
                ballVX = rv.X * bounceScale
                ballVY = rv.Y * bounceScale

                If currentBallType = BallType.Bouncy Then
                        ' give some bounce especially if there is no other bounce around
                        ballVX *= 1.05F
                        ballVY *= 1.05F
                End If

                    RegisterBounce()


                    ' Dust particles

                    Dim cxp As Single = ball.X + ball.W / 2
                    Dim cyp As Single = ball.Y + ball.H / 2
                    SpawnDust(cxp, cyp, normal)
                    ' Small nudge to avoid re-collision

                    ball.X += normal.X * EPSILON
                    ball.Y += normal.Y * EPSILON

            End If
        Next


        ' Heavy ball behaves like a paddle / deflector
        If Not hasBall AndAlso currentBallType = BallType.Heavy Then
            ' Applied whenever a Heavy ball is not held, on top of the in-flight drag, so in
            ' flight it keeps about 0.992 * 0.99 ≈ 98.2% of its speed per update.
            ballVX *= 0.99F
            ballVY *= 0.99F
        End If


        ' Bouncy ball wall bounce
        If Not hasBall AndAlso currentBallType = BallType.Bouncy Then
            ' Left / right walls
            If ball.X <= 0 OrElse ball.X + ball.W >= ClientSize.Width Then
                ' Only the Bouncy ball reflects off the window edges; other types can leave the
                ' screen and are lost below. The clamp puts it back within [0, Width - W].
                ballVX *= -1
                ball.X = Math.Max(0, Math.Min(ball.X, ClientSize.Width - ball.W))
                RegisterBounce()
            End If

            ' Top / bottom walls
            If ball.Y <= 0 OrElse ball.Y + ball.H >= ClientSize.Height Then
                ballVY *= -1
                ball.Y = Math.Max(0, Math.Min(ball.Y, ClientSize.Height - ball.H))
                RegisterBounce()
            End If
        End If

        ' Player collides with bucket
        If player.Rect.IntersectsWith(bucket.Rect) Then
            ' Same least-penetration push-out as for obstacles; the bucket is solid to the player
            ' but never costs a life.
            Dim overlapX1 = player.X + player.W - bucket.X
            Dim overlapX2 = bucket.X + bucket.W - player.X
            Dim overlapY1 = player.Y + player.H - bucket.Y
            Dim overlapY2 = bucket.Y + bucket.H - player.Y

            Dim minOverlapX = Math.Min(overlapX1, overlapX2)
            Dim minOverlapY = Math.Min(overlapY1, overlapY2)

            If minOverlapX < minOverlapY Then
                ' Horizontal collision
                If overlapX1 < overlapX2 Then
                    player.X -= overlapX1
                Else
                    player.X += overlapX2
                End If
            Else
                ' Vertical collision
                If overlapY1 < overlapY2 Then
                    player.Y -= overlapY1
                Else
                    player.Y += overlapY2
                End If
            End If
        End If

        ' Ball lands into bucket
        If Not hasBall AndAlso ball.Rect.IntersectsWith(bucket.Rect) Then
            ' Measured from the ball's top edge. With a 90 px bucket each third is 30 px, so only
            ' a ball top strictly between 30 and 60 px below the bucket top counts as centred; a
            ' ball entering from above has a negative offset and counts as an edge catch.
            Dim ballOffsetY As Single = ball.Y - bucket.Y
            Dim bucketThird As Double = bucket.H / 3

            ' Type multiplier FIRST
            Dim baseScore As Integer = 1

            Select Case currentBallType
                Case BallType.Heavy
                    baseScore = 2
                Case BallType.Timed
                    baseScore = 3
            End Select

            If tripleScoreActive Then
                baseScore *= 3
            End If

            ' Combo logic
            If ballOffsetY > bucketThird AndAlso ballOffsetY < bucketThird * 2 Then
                ' HandleComboMilestones sees the new combo value. Example: combo rising to 4 with
                ' 2 counted bounces on a Heavy ball under triple score gives (3 + 2) * 4 * 6 =
                ' 120.
                combo += 1
                HandleComboMilestones()
                comboDecayFramesLeft = COMBO_DECAY_MAX_FRAMES
                Dim bounceBonus = Math.Min(bounceCount, 5)
                score += (3 + bounceBonus) * combo * baseScore
            Else
                ' An edge catch still scores, without the combo multiplier. Example: a Normal ball
                ' with 3 bounces gives (1 + 3) * 1 = 4, and the combo restarts from 0.
                combo = 0
                glowParticles.Clear()

                comboDecayFramesLeft = 0
                lastComboMilestone = 0
                Dim bounceBonus = Math.Min(bounceCount, 5)
                score += (1 + bounceBonus) * baseScore
            End If
            Dim bx = bucket.X + bucket.W / 2
            Dim by = bucket.Y + bucket.H / 2

            SpawnSparkles(bx, by)

            If ballOffsetY > bucketThird AndAlso ballOffsetY < bucketThird * 2 Then
                SpawnSparkles(bx, by)
                SpawnSparkles(bx, by)
            End If


            ' The catch consumes the ball; its replacement gets a fresh random type before the
            ' reward checks below run.
            SpawnBall()

            StartBucketShake() ' Bucket shake on successful catch

            ' Combo rewards
            If combo > 0 AndAlso combo Mod 5 = 0 Then
                ' These run after every catch on the updated combo, apart from
                ' HandleComboMilestones. Example: combo 35 is a multiple of 5 and 7, so slow
                ' motion and magnet both restart; an edge catch leaves combo at 0 and triggers
                ' none.
                ActivateSlowMotion()
            End If
            If combo > 0 AndAlso combo Mod 10 = 0 Then
                ActivateTripleScore()
            End If
            If combo > 0 AndAlso combo Mod 7 = 0 Then
                ActivateMagnet()
            End If
            If combo > 0 AndAlso combo Mod 6 = 0 Then
                ActivateAutoAim()
            End If
        End If

        ' Ball loss
        If Not hasBall AndAlso (ball.X + ball.W < 0 OrElse ball.X > ClientSize.Width OrElse
       ball.Y + ball.H < 0 OrElse ball.Y > ClientSize.Height) Then
            ' Fires only when the ball rectangle is wholly outside one edge. It costs a life in
            ' every round; the Bouncy ball is clamped at the edges above, so it is not lost this
            ' way.
            combo = 0
            glowParticles.Clear()

            comboDecayFramesLeft = 0
            lastComboMilestone = 0
            lives -= 1
            ballInFlight = False
            ballTrail.Clear()
            If lives <= 0 Then
                secondTimer.Stop()
                cGameState = GameState.Paused
                MessageBox.Show($"Game Over{vbCrLf}Score: {score}", "Perfect Center Bucket")
                RestartGame()
                Exit Sub
            Else
                SpawnBall()
            End If
        End If

        ' Timed ball countdown
        If currentBallType = BallType.Timed AndAlso Not hasBall Then
            ' The countdown runs only while the ball is not held, so carrying a Timed ball stops
            ' its clock.
            timedBallFramesLeft -= 1
            If timedBallFramesLeft <= TIMED_FLASH_START_FRAMES Then
                ' Below 90 updates left visibility flips every 6 updates, and below 30 every 3.
                ' Example: it flips at 90, 84 ... 30, then at 27, 24, 21 and onward.
                Dim flashInterval As Integer = If(timedBallFramesLeft < 30, 3, 6)

                If timedBallFramesLeft Mod flashInterval = 0 Then
                    timedFlashToggle = Not timedFlashToggle
                End If
            Else
                timedFlashToggle = True
            End If
            ' Expiry costs a life and replaces the ball; Return ends this update early, so reward
            ' timers, the player clamp, combo decay and particles wait until the next step.
            If timedBallFramesLeft <= 0 Then
                combo = 0
                glowParticles.Clear()

                comboDecayFramesLeft = 0
                lastComboMilestone = 0
                lives -= 1
                If lives <= 0 Then
                    secondTimer.Stop()
                    cGameState = GameState.Paused
                    MessageBox.Show($"Game Over{vbCrLf}Score: {score}")
                    RestartGame()
                    Exit Sub
                End If

                SpawnBall()
                Return

            End If

        End If

        ' Reward timers
        If slowMoActive Then
            slowMoFramesLeft -= 1
            If slowMoFramesLeft <= 0 Then slowMoActive = False
        End If
        If magnetActive Then
            magnetFramesLeft -= 1
            If magnetFramesLeft <= 0 Then magnetActive = False
        End If
        If tripleScoreActive Then
            tripleScoreFramesLeft -= 1
            If tripleScoreFramesLeft <= 0 Then tripleScoreActive = False
        End If

        ' Runs after every push this update, so the final player position stays inside the client
        ' area; ByRef lets Clamp change the player field itself.
        Clamp(player)



        ' Combo decay timer handling
        If combo > 0 Then
            ' Only centred catches refill this timer; edge catches, hits and ball loss reset the
            ' combo directly.
            comboDecayFramesLeft -= 1
            If comboDecayFramesLeft <= 0 Then
                combo = 0
                glowParticles.Clear()

                comboDecayFramesLeft = 0
                lastComboMilestone = 0
            End If
        End If

        If combo > 0 Then
            comboPulseFrame += 1
        Else
            comboPulseFrame = 0
        End If


        ' Throwing animation timer
        If isThrowing Then
            throwAnimFrame += 1
            If throwAnimFrame >= THROW_ANIM_FRAMES Then
                isThrowing = False
                throwAnimFrame = 0
            End If
        End If

        ' Bucket shake timer
        If bucketShakeFramesLeft > 0 Then
            ' t runs from 14/15 down to 0, so sin(t * 4π) makes two full swings while the t factor
            ' fades them. Example: at 14 frames left, t ≈ 0.933 and the offset is about -4.2 px.
            bucketShakeFramesLeft -= 1
            Dim t As Single = bucketShakeFramesLeft / CSng(BUCKET_SHAKE_FRAMES)
            bucketShakeOffset = CSng(Math.Sin(t * Math.PI * 4)) * BUCKET_SHAKE_STRENGTH * t
        Else
            bucketShakeOffset = 0.0F
        End If

        ' Trail update
        If ballInFlight Then
            ' Speed is the velocity magnitude; a Normal throw at 12 leaves a trail until drag and
            ' bounces bring it under 8.
            Dim speed = Math.Sqrt(ballVX * ballVX + ballVY * ballVY)
            If speed >= BALL_TRAIL_SPEED_THRESHOLD Then
                ballTrail.Insert(0, New TrailPoint With {
            .X = ball.X,
            .Y = ball.Y,
            .Alpha = 180
        })
            End If
        End If

        ' Trail decay
        For i = ballTrail.Count - 1 To 0 Step -1
            Dim t = ballTrail(i)
            t.Alpha -= BALL_TRAIL_FADE
            If t.Alpha <= 0 Then
                ballTrail.RemoveAt(i)
            Else
                ballTrail(i) = t
            End If
        Next

        ' Limit trail length
        If ballTrail.Count > BALL_TRAIL_MAX Then
            ' Trimming from index BALL_TRAIL_MAX drops the oldest points, because new ones are
            ' inserted at the front.
            ballTrail.RemoveRange(BALL_TRAIL_MAX, ballTrail.Count - BALL_TRAIL_MAX)
        End If

        ' Sparkles update
        For i = sparkles.Count - 1 To 0 Step -1
            ' Gravity is added to VY before the move, so the initial upward pop turns into a fall;
            ' the reverse loop lets RemoveAt run without skipping entries.
            Dim p = sparkles(i)
            p.VY += SPARKLE_GRAVITY
            p.X += p.VX
            p.Y += p.VY
            p.Life -= 1
            If p.Life <= 0 Then
                sparkles.RemoveAt(i)
            Else
                sparkles(i) = p
            End If
        Next

        ' Dust update
        For i = dustParticles.Count - 1 To 0 Step -1
            Dim d = dustParticles(i)
            d.VY += DUST_GRAVITY
            d.X += d.VX
            d.Y += d.VY
            d.Life -= 1
            If d.Life <= 0 Then
                dustParticles.RemoveAt(i)
            Else
                dustParticles(i) = d
            End If
        Next

        ' --- Combo Burst Glow Particles ---
        ' Spawn glow particles based on combo intensity
        If combo > 0 AndAlso ballInFlight Then
            ' One glow particle per update below combo 5, two from 5 and four from 10, each moving
            ' outward at 0.2 to 1.0 px per update.
            Dim glowCount As Integer = 1

            If combo >= 5 Then glowCount = 2
            If combo >= 10 Then glowCount = 4

            For i = 1 To glowCount
                Dim angle As Single = CSng(rng.NextDouble() * Math.PI * 2)
                Dim speed As Single = CSng(rng.NextDouble() * 0.8 + 0.2)

                glowParticles.Add(New GlowParticle With {
        .X = CSng(ball.X + ball.W / 2),
        .Y = CSng(ball.Y + ball.H / 2),
        .VX = CSng(Math.Cos(angle) * speed),
        .VY = CSng(Math.Sin(angle) * speed),
        .Life = GLOW_LIFE,
        .Radius = rng.Next(6, 12),
        .Alpha = 140
    })
            Next
        End If

        ' Update & fade glow particles
        For i = glowParticles.Count - 1 To 0 Step -1
            Dim g = glowParticles(i)

            g.X += g.VX
            g.Y += g.VY
            ' Alpha tracks remaining life: Life 10 of 20 gives 140 * 0.5 = 70.
            g.Life -= 1

            ' Smooth fade out
            g.Alpha = CInt(140 * (g.Life / CSng(GLOW_LIFE)))

            If g.Life <= 0 Then
                glowParticles.RemoveAt(i)
            Else
                glowParticles(i) = g
            End If
        Next

    End Sub

    ''' <summary>
    ''' Resets throw state and rolls the type: below 0.15 Bouncy, below 0.3 Timed, below 0.5 Heavy,
    ''' otherwise Normal, giving 15%, 15%, 20% and 50%. The ball is left lying loose, neither held
    ''' nor in flight, until the player walks over it.
    ''' </summary>
    Private Sub SpawnBall()
        ballInFlight = False
        bounceCount = 0
        hasBall = False
        throwCooldown = 0
        pickupCooldown = 0
        Dim roll = rng.NextDouble()
        If roll < 0.15 Then
            currentBallType = BallType.Bouncy
            ball.W = 14
            ball.H = 14
        ElseIf roll < 0.3 Then
            currentBallType = BallType.Timed
            ball.W = 14
            ball.H = 14
            timedBallFramesLeft = TIMED_BALL_MAX_FRAMES
        ElseIf roll < 0.5 Then
            currentBallType = BallType.Heavy
            ball.W = 20
            ball.H = 20
        Else
            currentBallType = BallType.Normal
            ball.W = 14
            ball.H = 14
        End If

        If currentBallType <> BallType.Timed Then timedBallFramesLeft = 0
        Dim newPos As New Rectangle
        ballVX = 0
        ballVY = 0
        Dim tries As Integer = 0
        ' Tries up to 51 random spots that avoid the player, the bucket and every obstacle's full
        ' travel lane; after the 51st try it keeps the last candidate even if it overlaps. The
        ' exclusive upper bound gives X from 20 to Width - 51 and Y from 40 to Height - 61.
        Do
            newPos = New Rectangle(
            rng.Next(20, ClientSize.Width - 50),
            rng.Next(40, ClientSize.Height - 60),
            ball.W, ball.H)

            tries = tries + 1
            If tries > 50 Then Exit Do
        Loop While newPos.IntersectsWith(player.Rect) OrElse newPos.IntersectsWith(bucket.Rect) OrElse obstacleLanes.Any(Function(o) newPos.IntersectsWith(o.Rect))

        ' Avoid spawning too close to player or bucket
        ball = New Entity With {.X = newPos.X, .Y = newPos.Y, .W = ball.W, .H = ball.H}
        ballTrail.Clear()

    End Sub


    ''' <summary>
    ''' Runs once per second from secondTimer: it lowers the clock, attempts obstacle spawns at
    ''' 15-second marks, starts a new round at zero, and spawns enemies every 30 seconds.
    ''' </summary>
    Private Sub Countdown(sender As Object, e As EventArgs)
        If timeLeft > 0 Then timeLeft -= 1
        ' Spawn obstacles based on time elapsed
        If timeLeft > 0 AndAlso timeLeft <= nextObstacleTime Then
            SpawnObstacle()
            nextObstacleTime -= OBSTACLE_TIME_STEP
        End If

        ' End of round reset
        If timeLeft = 0 Then
            ' Starts a new round: contact damage turns on, the clock returns to 180, obstacle
            ' marks restart at 150, 3 lives are added, and the obstacle speed factor flips between
            ' growing and shrinking.
            gamePhase = True
            timeLeft = 60 * 3
            nextObstacleTime = 150
            lives += 3
            OBSTACLE_SPEED_SCALE = -OBSTACLE_SPEED_SCALE ' toggle speed direction
        End If

        ' Spawn enemies periodically
        If timeLeft Mod 30 = 0 AndAlso enemies.Count < 6 Then
            SpawnEnemy()
        End If

    End Sub


    ''' <summary>
    ''' Movement keys only set flags, read by the next update; pause, restart and quit act at once.
    ''' </summary>
    Protected Overrides Sub OnKeyDown(e As KeyEventArgs)

        Select Case e.KeyCode

            Case Keys.Up
                moveUp = True
            Case Keys.Down
                moveDown = True
            Case Keys.Left
                moveLeft = True
            Case Keys.Right
                moveRight = True
            Case Keys.Space
                ' Space throws only while Running, whereas mouse throws are blocked only when
                ' Paused.
                If cGameState = GameState.Running Then ThrowStraight()
            Case Keys.P
                TogglePause()

            ' Works from any state, including paused, and leaves the game running.
            Case Keys.R
                RestartGame()
                cGameState = GameState.Running
                gameClock.Restart()       ' reset game clock
                lastTime = gameClock.ElapsedMilliseconds

            Case Keys.Escape, Keys.Q
                ConfirmQuit()
            Case Keys.PageUp
            Case Keys.PageDown
            Case Keys.End
            Case Keys.Home
        End Select

    End Sub

    ''' <summary>
    ''' Any mouse button throws toward the cursor along the unit vector from the player's centre;
    ''' with auto-aim that vector is blended 75/25 with the direction to the bucket and normalised
    ''' again. Example: clicked (1, 0) and bucket (0, 1) blend to (0.75, 0.25), which normalises to
    ''' about (0.949, 0.316).
    ''' </summary>
    Protected Overrides Sub OnMouseDown(e As MouseEventArgs)
        If cGameState = GameState.Paused Then Exit Sub
        If hasBall And throwCooldown = 0 Then
            Dim px As Double = player.X + player.W / 2.0
            Dim py As Double = player.Y + player.H / 2.0
            Dim dx As Double = e.X - px
            Dim dy As Double = e.Y - py
            Dim len = Math.Sqrt(dx * dx + dy * dy)
            ' A click exactly on the player's centre has no direction, so nothing is thrown.
            If len = 0 Then Exit Sub
            dx /= len : dy /= len
            If autoAimActive Then
                Dim bx = bucket.X + bucket.W / 2.0
                Dim by = bucket.Y + bucket.H / 2.0

                ' Direction from player to bucket
                Dim abx = bx - px
                Dim aby = by - py
                Dim alen = Math.Sqrt(abx * abx + aby * aby)

                If alen > 0 Then
                    abx /= alen : aby /= alen

                    ' Blend user aim with bucket-aim
                    dx = dx * (1.0 - AUTOAIM_STRENGTH) + abx * AUTOAIM_STRENGTH
                    dy = dy * (1.0 - AUTOAIM_STRENGTH) + aby * AUTOAIM_STRENGTH

                    ' Re-normalize after blending
                    Dim blen = Math.Sqrt(dx * dx + dy * dy)
                    dx /= blen : dy /= blen
                End If

                autoAimThrowsLeft -= 1
                If autoAimThrowsLeft <= 0 Then autoAimActive = False
            End If

            hasBall = False
            ballInFlight = True

            ' --- THROW ANIMATION ---
            isThrowing = True
            throwAnimFrame = 0

            ' Spawn ball from player (small offset so it doesn't instantly collide)
            ball.X = CSng(px + dx * 20)
            ' The ball starts 20 px from the player's centre along the aim; a pickupCooldown of 15
            ' keeps the pickup test from catching it back at once.
            ball.Y = CSng(py + dy * 20)


            Dim throwSpd As Single
            ' Mouse throw speeds are Heavy 7, Bouncy 10, Timed 14 and Normal THROW_SPEED (12).
            If currentBallType = BallType.Heavy Then
                throwSpd = 7.0F ' lighter throw
            ElseIf currentBallType = BallType.Bouncy Then
                throwSpd = 10.0F ' Lighter throw
            ElseIf currentBallType = BallType.Timed Then
                throwSpd = 14.0F
            Else
                throwSpd = THROW_SPEED
            End If

            ballVX = CSng(dx * throwSpd)
            ballVY = CSng(dy * throwSpd)

            throwCooldown = 15
            pickupCooldown = 15
        End If
    End Sub

    ''' <summary>
    ''' Changes the caller's variable because the parameter is ByRef. The right and bottom tests run
    ''' after the left and top ones, so an entity larger than the client area ends up aligned to the
    ''' right or bottom.
    ''' </summary>
    Public Sub Clamp(ByRef e As Entity)
        If e.X < 0 Then e.X = 0
        If e.Y < 0 Then e.Y = 0
        If e.X + e.W > ClientSize.Width Then e.X = ClientSize.Width - e.W
        If e.Y + e.H > ClientSize.Height Then e.Y = ClientSize.Height - e.H
    End Sub

    ''' <summary>
    ''' Draws each frame from the state UpdateGame maintains, back to front: background, bucket,
    ''' obstacles, enemies, player, glow, trail, ball, particles, HUD text, combo meter, ball icon,
    ''' and the pause overlay last so it sits on top.
    ''' </summary>
    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        Dim g = e.Graphics
        g.Clear(Color.DarkGreen)

        ' Bucket with shake
        Dim bucketRect As New Rectangle(
    CInt(bucket.X + bucketShakeOffset),
    CInt(bucket.Y),
    bucket.W,
    bucket.H
)

        ' Fill + outline
        g.FillRectangle(Brushes.DarkGray, bucketRect)
        ' The separators drawn next mark one and two thirds of the bucket height, the band the
        ' catch test treats as centred; they use bucket.X without the shake offset.
        g.DrawRectangle(Pens.WhiteSmoke, bucketRect)

        ' Bucket internal separators relative to bucket position
        g.DrawLine(Pens.White,
               bucket.X,
               CSng(bucket.Y + bucket.H / 3),
               bucket.X + bucket.W,
               CSng(bucket.Y + bucket.H / 3))

        g.DrawLine(Pens.White,
               bucket.X,
               CSng(bucket.Y + bucket.H * 2 / 3),
               bucket.X + bucket.W,
               CSng(bucket.Y + bucket.H * 2 / 3))
        ' Draw obstacles
        For i = 0 To obstacles.Count - 1
            Dim o = obstacles(i)

            If obstacleBreakable(i) Then
                ' Colour moves from green at full HP toward red as HP falls. Example: 2 of 3 HP
                ' gives a ratio of 0.667, red about 85 and green about 170.
                Dim hpRatio As Single = obstacleHP(i) / CSng(obstacleMaxHP(i))
                Dim col As Color = Color.FromArgb(
            255,
            255 * (1 - hpRatio),
            255 * hpRatio,
            100
        )

                Using b As New SolidBrush(col)
                    g.FillRectangle(b, o.Rect)
                End Using
            Else
                ' Unbreakable obstacles
                g.FillRectangle(Brushes.CadetBlue, o.Rect)
            End If
            g.DrawRectangle(Pens.WhiteSmoke, o.Rect)
        Next

        ' Draw enemies
        For Each e2 In enemies
            g.FillEllipse(Brushes.DarkRed, e2.Rect)
            g.DrawEllipse(Pens.Black, e2.Rect)
        Next

        ' --- Player throw animation (squash & stretch) ---
        If isThrowing Then
            ' The throw pose stretches sideways by 6 * sin(tπ): zero at the start, 6 px at frame 4
            ' of 8, then shrinking.
            Dim t = throwAnimFrame / THROW_ANIM_FRAMES
            Dim stretch = CInt(6 * Math.Sin(t * Math.PI))
            Dim r As New Rectangle(CInt(player.X),
                             CInt(player.Y),
                             player.W + stretch,
                             player.H)
            g.FillEllipse(Brushes.OrangeRed, r)

            ' ----- Direction line during throw -----
            Dim cx As Single = r.Right
            Dim cy As Single = CSng(r.Top + r.Height / 2)

            Using linePen As New Pen(Color.Black, 2)
                g.DrawLine(linePen,
                           cx - 6, cy,
                           cx + 6, cy)
            End Using
        End If

        ' Player damage feedback (flash)
        Dim playerBrush As Brush
        ' During the damage cooldown the player is invisible whenever cooldown mod 6 is 0, 1 or 2,
        ' so it blinks every 3 updates.
        If playerDamageCooldown > 0 AndAlso (playerDamageCooldown Mod 6) < 3 Then
            playerBrush = Brushes.Transparent
        Else
            playerBrush = Brushes.DarkOrange
        End If
        ' While throwing, the stretched ellipse drawn above replaces the normal player.
        If Not isThrowing Then g.FillEllipse(playerBrush, player.Rect)

        ' --- Combo Burst Glow Rendering ---
        For Each gp In glowParticles

            ' Glow colour follows the current combo at draw time, so existing particles change
            ' colour as soon as a milestone is reached.
            Using glowBrush As New SolidBrush(Color.FromArgb(gp.Alpha, If(combo >= 10, Color.Gold, If(combo >= 5, Color.Cyan, Color.Lime))))

                g.FillEllipse(
                    glowBrush,
                    gp.X - gp.Radius,
                    gp.Y - gp.Radius,
                    gp.Radius * 2,
                    gp.Radius * 2
                )
            End Using

        Next

        ' --- Ball trail (before main ball) ---
        Dim ballBrush As Brush

        ' --- Color-dependent trail brush ---
        If currentBallType = BallType.Heavy Then
            ' The type colour is reused for the trail; the DirectCast below works because every
            ' choice is a SolidBrush from Brushes.
            ballBrush = Brushes.OrangeRed
        ElseIf currentBallType = BallType.Bouncy Then
            ballBrush = Brushes.Lime
        ElseIf currentBallType = BallType.Timed Then
            ballBrush = Brushes.Red
        Else
            ballBrush = Brushes.Yellow
        End If
        For Each t In ballTrail
            ' Create a new brush with the trail's Alpha, preserving the base color
            Using trailBrush = New SolidBrush(Color.FromArgb(t.Alpha, DirectCast(ballBrush, SolidBrush).Color))
                g.FillEllipse(
        trailBrush,
        t.X,
        t.Y,
        ball.W,
        ball.H
             )
            End Using

        Next

        ' Ball with flashing effect
        Dim shouldDrawBall As Boolean = True

        ' Only a Timed ball in its last 90 updates can be hidden by the flash toggle.
        If currentBallType = BallType.Timed AndAlso timedBallFramesLeft <= TIMED_FLASH_START_FRAMES Then
            shouldDrawBall = timedFlashToggle
        End If

        If shouldDrawBall Then
            g.FillEllipse(ballBrush, ball.Rect)
        End If

        ' Timer ring (only during last 30 frames)
        If currentBallType = BallType.Timed AndAlso timedBallFramesLeft <= 30 Then
            Using ringPen As New Pen(Color.White, 2)
                g.DrawEllipse(ringPen, ball.Rect)
            End Using
        End If

        ' --- Coin sparkles ---
        For Each p In sparkles
            Dim alpha As Integer = CInt(255 * (p.Life / CSng(SPARKLE_LIFE)))
            Using sparkleBrush As New SolidBrush(Color.FromArgb(alpha, Color.Gold))
                g.FillEllipse(sparkleBrush, p.X, p.Y, p.Size, p.Size)
            End Using
        Next

        ' --- Bucket dust ---
        For Each d In dustParticles
            Dim alpha As Integer =
        CInt(180 * (d.Life / CSng(DUST_LIFE)))

            Using dustBrush As New SolidBrush(Color.FromArgb(alpha, Color.SandyBrown))
                g.FillEllipse(dustBrush,
                  d.X, d.Y, d.Size, d.Size)
            End Using
        Next

        ' Player / ball type indicator
        g.DrawString($"Score: {score}", New Font("Arial", 12, FontStyle.Bold), Brushes.White, 10, 10)
        g.DrawString($"Time: {timeLeft}", New Font("Arial", 12), Brushes.White, 10, 30)
        g.DrawString($"Lives: {lives}", New Font("Arial", 12, FontStyle.Bold), Brushes.LightCoral, 10, 130)

        If currentBallType = BallType.Timed Then
            ' Ball time shows ceiling(frames / 30): 900 shows 30, and 1 shows 1.
            g.DrawString($"Ball Time: {Math.Ceiling(timedBallFramesLeft / 30)}", New Font("Arial", 11, FontStyle.Bold), Brushes.Salmon, 10, 50)
        End If

        ' Banner for rewards
        If slowMoActive Then g.DrawString("SLOW MOTION!", New Font("Arial", 14, FontStyle.Bold), Brushes.Cyan, 300, 10)
        If magnetActive Then g.DrawString("MAGNET BUCKET!", New Font("Arial", 14, FontStyle.Bold), Brushes.LightPink, 300, 30)
        If tripleScoreActive Then g.DrawString("TRIPLE SCORE!", New Font("Arial", 14, FontStyle.Bold), Brushes.Gold, 300, 50)
        If autoAimActive Then g.DrawString($"AUTO AIM ({autoAimThrowsLeft})", New Font("Arial", 14, FontStyle.Bold), Brushes.LightSkyBlue, 300, 70)

        Dim difficultyLevel As Integer = difficultyTimer \ DIFFICULTY_STEP_FRAMES
        g.DrawString($"Difficulty: {difficultyLevel}", New Font("Arial", 11, FontStyle.Bold), Brushes.Orange, 10, 70)
        g.DrawString($"Obstacles: {obstacles.Count}", New Font("Arial", 11, FontStyle.Bold), Brushes.LightSteelBlue, 10, 90)
        g.DrawString($"Bucket Size: {bucket.H}", New Font("Arial", 11, FontStyle.Bold), Brushes.LightCoral, 10, 110)

        If bucketMoveMode = bMoveMode.Paused Then
            g.DrawString("BUCKET PAUSED", New Font("Arial", 12, FontStyle.Bold), Brushes.LightGray, 300, 90)
        ElseIf bucketMoveMode = bMoveMode.Burst Then
            g.DrawString("BUCKET BURST!", New Font("Arial", 12, FontStyle.Bold), Brushes.Red, 300, 90)
        End If

        If combo > 0 Then
            ' Shows the decay fraction in sixths: 1800 frames left shows 6, 900 shows 3, and any
            ' positive value shows at least 1.
            Dim ratio = comboDecayFramesLeft / CSng(COMBO_DECAY_MAX_FRAMES)
            g.DrawString($"Combo Timer: {Math.Ceiling(ratio * 6)}", New Font("Arial", 10, FontStyle.Bold), Brushes.LightGoldenrodYellow, 10, 220)
        End If

        g.DrawString($"Bounces: {bounceCount}", New Font("Arial", 11, FontStyle.Bold), Brushes.Lime, 10, 150)

        If combo >= 10 Then
            g.DrawString("🔥 COMBO x10 BONUS! 🔥", New Font("Arial", 14, FontStyle.Bold), Brushes.Gold, 250, 120)
        ElseIf combo >= 5 Then
            g.DrawString("⚡ COMBO x5 BONUS!", New Font("Arial", 14, FontStyle.Bold), Brushes.Cyan, 260, 120)
        End If

        ' --- Combo Multiplier Progress Meter ---
        If combo > 0 Then
            Dim ratio As Single = comboDecayFramesLeft / CSng(COMBO_DECAY_MAX_FRAMES)
            ratio = Math.Max(0.0F, Math.Min(1.0F, ratio))

            ' Base background
            g.FillRectangle(Brushes.DimGray, COMBO_METER_X, COMBO_METER_Y, COMBO_METER_WIDTH, COMBO_METER_HEIGHT)


            ' Progress fill
            ' Determine brush color based on combo milestone
            Dim meterBrush As Brush
            If combo >= 10 Then
                meterBrush = Brushes.Gold
            ElseIf combo >= 5 Then
                meterBrush = Brushes.Cyan
            Else
                meterBrush = Brushes.Lime
            End If

            ' Calculate pulse offset
            Dim pulseOffset As Integer = 0
            If combo >= 5 Then
                ' From combo 5 the fill height wobbles by up to ±3 px, one cycle every 2π / 0.25 ≈
                ' 25 updates.
                pulseOffset = CInt(Math.Sin(comboPulseFrame * 0.25) * 3) ' subtle smooth pulse
            End If

            ' Progress fill
            g.FillRectangle(meterBrush, COMBO_METER_X, COMBO_METER_Y, CInt(COMBO_METER_WIDTH * ratio), COMBO_METER_HEIGHT + pulseOffset)


            ' Border
            g.DrawRectangle(Pens.White, COMBO_METER_X, COMBO_METER_Y, COMBO_METER_WIDTH, COMBO_METER_HEIGHT)

            ' Optional label
            g.DrawString($"COMBO x{combo}", New Font("Arial", 10, FontStyle.Bold), Brushes.White, 10, 120 + 64)
        End If

        If hasBall Then
            g.DrawString("⚠ ENEMIES CAN STEAL THE BALL!", New Font("Arial", 11, FontStyle.Bold), Brushes.Red, 250, 150)
        End If


        DrawBallTypeIcon(g)

        ' --- Pause Overlay ---
        If cGameState = GameState.Paused Then
            Using pauseFont As New Font("Arial", 32, FontStyle.Bold)
                g.DrawString("PAUSED", pauseFont, Brushes.White,
                     ClientSize.Width \ 2 - 80,
                     ClientSize.Height \ 2 - 40)
            End Using
            g.DrawString("Press Q or ESC to Quit", New Font("Arial", 12, FontStyle.Bold), Brushes.LightGray,
                 ClientSize.Width \ 2 - 110, ClientSize.Height \ 2 + 10)
        End If


    End Sub


    Protected Overrides Sub OnKeyUp(e As KeyEventArgs)
        Select Case e.KeyCode
            Case Keys.Up : moveUp = False
            Case Keys.Down : moveDown = False
            Case Keys.Left : moveLeft = False
            Case Keys.Right : moveRight = False
        End Select
    End Sub
    ''' <summary>
    ''' Converts real time into whole fixed steps: time since the last call is added to accumulator,
    ''' UpdateGame runs once per full 1/30 second, and the remainder carries over. Example: 75 ms
    ''' adds 0.075, runs two updates and leaves about 0.0083. When not Running it only repaints and
    ''' lets lastTime go stale, which is why resume and restart reset lastTime.
    ''' </summary>
    Sub GameLoopIdle(sender As Object, e As EventArgs)
        Select Case cGameState
            Case GameState.Running
                Dim currentTime = gameClock.ElapsedMilliseconds
                Dim deltaTime = (currentTime - lastTime) / 1000.0
                lastTime = currentTime

                accumulator += deltaTime
                While accumulator >= FIXED_STEP
                    UpdateGame()
                    accumulator -= FIXED_STEP
                End While

                Invalidate()

            Case Else
                Invalidate()
        End Select
    End Sub


''' <summary>
''' Throws to the right with a small lift, or straight at the bucket centre while auto-aim is
''' active; here auto-aim replaces the direction rather than blending. Timed uses THROW_SPEED in
''' this path.
''' </summary>
Public Sub ThrowStraight()
        If Not hasBall OrElse throwCooldown > 0 Then Exit Sub
        hasBall = False
        ballInFlight = True

        ' --- THROW ANIMATION ---
        isThrowing = True
        throwAnimFrame = 0

        ' Spawn ball slightly in front of the player
        ball.X = player.X + player.W
        ' Integer division centres the ball vertically: a 30 px player and 14 px ball give
        ' player.Y + 15 - 7 = player.Y + 8.
        ball.Y = player.Y + player.H \ 2 - ball.H \ 2

        Dim speed As Single
        If currentBallType = BallType.Heavy Then
            speed = 7.0F
        ElseIf currentBallType = BallType.Bouncy Then
            speed = 10.0F
        Else
            speed = THROW_SPEED
        End If
        Dim dx As Single = 1.0F
        Dim dy As Single = 0.0F

        If autoAimActive Then
            Dim px As Double = player.X + player.W / 2.0
            Dim py As Double = player.Y + player.H / 2.0
            Dim bx As Double = bucket.X + bucket.W / 2.0
            Dim by As Double = bucket.Y + bucket.H / 2.0

            dx = CSng(bx - px)
            dy = CSng(by - py)

            Dim len = Math.Sqrt(dx * dx + dy * dy)
            If len > 0 Then
                dx /= CSng(len)
                dy /= CSng(len)
            End If

            autoAimThrowsLeft -= 1
            If autoAimThrowsLeft <= 0 Then autoAimActive = False
        End If

        ballVX = dx * speed
        ballVY = dy * speed

        ' The lift is added after scaling, so a Normal throw leaves at (12, -2).
        ballVY -= 2.0F
        ' Give small cooldown so ball immediately exits player
        throwCooldown = 15
        pickupCooldown = 15
    End Sub

    ' helper function
    Private Function GetObstacleSweep(o As Entity, v As PointF, frames As Integer) As Rectangle
        ' Returns the rectangle covering the obstacle now and after frames updates at velocity v;
        ' Min and Max handle negative velocity. Example: X 300, W 30, v.X -2 and 10 frames give a
        ' left of 280 and a right of 330.
        Dim x1 = Math.Min(o.X, o.X + v.X * frames)
        Dim y1 = Math.Min(o.Y, o.Y + v.Y * frames)
        Dim x2 = Math.Max(o.X + o.W, o.X + o.W + v.X * frames)
        Dim y2 = Math.Max(o.Y + o.H, o.Y + o.H + v.Y * frames)
        Return Rectangle.FromLTRB(CInt(x1), CInt(y1), CInt(x2), CInt(y2))
    End Function

    ''' <summary>
    ''' Activating a reward that is already active restarts its duration at full length rather than
    ''' adding to it; auto-aim likewise resets to 3 throws.
    ''' </summary>
    Public Sub ActivateSlowMotion()
        slowMoActive = True
        slowMoFramesLeft = SLOWMO_DURATION_FRAMES
    End Sub

    Public Sub ActivateMagnet()
        magnetActive = True
        magnetFramesLeft = MAGNET_DURATION_FRAMES
    End Sub

    Public Sub ActivateTripleScore()
        tripleScoreActive = True
        tripleScoreFramesLeft = TRIPLE_SCORE_DURATION_FRAMES
    End Sub

    Public Sub ActivateAutoAim()
        autoAimActive = True
        autoAimThrowsLeft = AUTOAIM_THROWS
    End Sub

    ''' <summary>
    ''' Makes one attempt per call and may add nothing: at the obstacle limit, or when the random
    ''' rectangle overlaps an existing obstacle, it exits before touching any list. Once
    ''' obstacles.Add runs, each parallel list gets exactly one entry below. Height is 120 to 219, X
    ''' 200 to Width - 201, and Y 0 to Height - h - 1.
    ''' </summary>
    Public Sub SpawnObstacle()
        ' Obstacle limit control
        If obstacles.Count >= MAX_OBSTACLES Then Exit Sub

        ' Safer obstacle sizes
        Dim w As Integer = 30
        Dim h As Integer = rng.Next(120, 220)

        ' Safe horizontal range (wall-safe)
        Dim x As Integer = rng.Next(200, ClientSize.Width - 200)
        Dim y As Integer = rng.Next(0, ClientSize.Height - h)

        Dim newObs As New Entity With {.X = x, .Y = y, .W = w, .H = h}

        ' Prevent stacking obstacles
        For Each o In obstacles
            ' Only current positions are compared, so the new obstacle's lane may still cross
            ' others.
            If newObs.Rect.IntersectsWith(o.Rect) Then Exit Sub
        Next

        obstacles.Add(newObs)

        ' --- Obstacle Durability Assignment ---
        Dim breakable As Boolean = (rng.NextDouble() < 0.6) ' 60% breakable
        If breakable Then
            Dim hp = rng.Next(BREAKABLE_MIN_HP, BREAKABLE_MAX_HP + 1)
            obstacleHP.Add(hp)
            obstacleMaxHP.Add(hp)
            obstacleBreakable.Add(True)
        Else
            ' Indestructible
            obstacleHP.Add(999)
            obstacleMaxHP.Add(999)
            obstacleBreakable.Add(False)
        End If

        ' Random speed + direction
        If rng.NextDouble() < 0.5 Then
            ' Speed is 1 or 2 px per update, in a random direction along the chosen axis.
            Dim dir As Single = If(rng.Next(2) = 0, -1, 1)
            obstacleVel.Add(New PointF(0, dir * rng.Next(1, 3)))
            obstacleMoveTypes.Add(oMoveType.Vertical)

            ' A vertical mover can reach any height, so its lane is a full-height column; a
            ' horizontal mover gets a full-width row. SpawnBall keeps new balls out of these
            ' lanes.
            obstacleLanes.Add(New Entity With {
            .X = x,
            .Y = 0,
            .W = w,
            .H = ClientSize.Height
        })
        Else
            Dim dir As Single = If(rng.Next(2) = 0, -1, 1)
            obstacleVel.Add(New PointF(dir * rng.Next(1, 3), 0))
            obstacleMoveTypes.Add(oMoveType.Horizontal)

            obstacleLanes.Add(New Entity With {
            .X = 0,
            .Y = y,
            .W = ClientSize.Width,
            .H = h
        })
        End If
    End Sub
    ''' <summary>
    ''' Draws a small icon of the current ball type with its name below; a Timed ball also gets an
    ''' arc showing the fraction of its countdown left.
    ''' </summary>
    Private Sub DrawBallTypeIcon(g As Graphics)
        Dim iconX As Integer = 15
        Dim iconY As Integer = 270
        Dim iconSize As Integer = 20

        Dim brush As Brush =
        If(currentBallType = BallType.Heavy, Brushes.OrangeRed,
        If(currentBallType = BallType.Bouncy, Brushes.Lime,
        If(currentBallType = BallType.Timed, Brushes.Red,
        Brushes.Yellow)))

        ' Base ball
        g.FillEllipse(brush, iconX, iconY, iconSize, iconSize)
        g.DrawEllipse(Pens.White, iconX, iconY, iconSize, iconSize)

        ' Timed ball radial ring (only for Timed type)
        If currentBallType = BallType.Timed Then
            Dim ratio As Single = timedBallFramesLeft / CSng(TIMED_BALL_MAX_FRAMES)
            ' Sweep is proportional to time left: 450 of 900 frames gives 180 degrees, drawn
            ' clockwise from the top at -90.
            Dim sweep As Single = 360.0F * ratio

            Using ringPen As New Pen(Color.White, 2)
                g.DrawArc(ringPen,
                      iconX - 2, iconY - 2,
                      iconSize + 4, iconSize + 4,
                      -90,
                      sweep)
            End Using
        End If

        ' Label
        g.DrawString(currentBallType.ToString(),
                 New Font("Arial", 9, FontStyle.Bold),
                 Brushes.White,
                 iconX - 5,
                 iconY + iconSize + 4)
    End Sub

    ''' <summary>
    ''' Counts a bounce unless one was already counted in the previous update. Example: bounces at
    ''' frames 100 and 101 count once; another at frame 102 counts again.
    ''' </summary>
    Private Sub RegisterBounce()
        ' Prevent multiple bounce counts per micro-collision
        If frameCounter - lastBounceFrame < 2 Then Exit Sub

        bounceCount += 1
        lastBounceFrame = frameCounter
    End Sub
    ''' <summary>
    ''' Called after combo is incremented on a centred catch. Each milestone pays once per combo run
    ''' because lastComboMilestone resets with combo; reaching 10 after 5 grants triple score,
    ''' magnet and 75 points on top of the earlier 25.
    ''' </summary>
    Public Sub HandleComboMilestones()
        ' --- Combo x5 reward ---
        If combo >= 5 AndAlso lastComboMilestone < 5 Then
            lastComboMilestone = 5
            ActivateSlowMotion()
            score += 25 ' Immediate bonus
        End If

        ' --- Combo x10 reward ---
        If combo >= 10 AndAlso lastComboMilestone < 10 Then
            lastComboMilestone = 10
            ActivateTripleScore()
            ActivateMagnet()
            score += 75 ' Immediate bonus
        End If
    End Sub

    ' Helper for collision normals
    Private Function Dot(a As PointF, b As PointF) As Single
        Return a.X * b.X + a.Y * b.Y
    End Function

    ''' <summary>
    ''' Returns the zero vector for lengths under 0.0001, so Reflect does not divide by zero on a
    ''' degenerate normal.
    ''' </summary>
    Private Function Normalize(v As PointF) As PointF
        Dim len As Single = Math.Sqrt(v.X * v.X + v.Y * v.Y)
        If len < 0.0001F Then Return New PointF(0, 0)
        Return New PointF(v.X / len, v.Y / len)
    End Function

    ''' <summary>
    ''' Computes v - 2(v·n)n after normalising n, mirroring the velocity across the surface while
    ''' keeping its tangential part.
    ''' </summary>
    Private Function Reflect(velocity As PointF, normal As PointF) As PointF
        normal = Normalize(normal)
        Dim dotProduct As Single = Dot(velocity, normal)
        Return New PointF(
            velocity.X - 2 * dotProduct * normal.X,
            velocity.Y - 2 * dotProduct * normal.Y
        )
    End Function


    ''' <summary>
    ''' Picks random positions until one is clear of all obstacles, the player and the bucket. X
    ''' falls in 150 to Width - 151 and Y in 80 to Height - 81, and each velocity component is
    ''' independently -2 or +2.
    ''' </summary>
    Public Sub SpawnEnemy()
        Dim newEnemy As Entity
        Dim overlap As Boolean

        Do
            overlap = False
            newEnemy = New Entity With {
        .W = ENEMY_SIZE,
        .H = ENEMY_SIZE,
        .X = rng.Next(150, ClientSize.Width - 150),
        .Y = rng.Next(80, ClientSize.Height - 80)
    }

            ' Check obstacles
            For Each o In obstacles
                If newEnemy.Rect.IntersectsWith(o.Rect) Then
                    overlap = True
                    Exit For
                End If
            Next

            ' Check player and bucket
            If newEnemy.Rect.IntersectsWith(player.Rect) Then overlap = True
            If newEnemy.Rect.IntersectsWith(bucket.Rect) Then overlap = True

        Loop While overlap

        enemies.Add(newEnemy)
        Dim vx As Single = If(rng.Next(2) = 0, -ENEMY_SPEED, ENEMY_SPEED)
        Dim vy As Single = If(rng.Next(2) = 0, -ENEMY_SPEED, ENEMY_SPEED)
        enemyVel.Add(New PointF(vx, vy))
    End Sub
    Public Sub StartBucketShake()
        bucketShakeFramesLeft = BUCKET_SHAKE_FRAMES
    End Sub
    ''' <summary>
    ''' Adds 20 particles per call; a centred catch calls this three times.
    ''' </summary>
    Public Sub SpawnSparkles(cx As Single, cy As Single)
        ' Each of the 20 sparkles gets a random direction, speed 1 to 5, an extra 2 px upward push
        ' and a size of 2 to 4 px.
        For i = 1 To 20
            Dim angle As Single = CSng(rng.NextDouble() * Math.PI * 2)
            Dim speed As Single = CSng(rng.NextDouble() * 4 + 1)

            sparkles.Add(New Sparkle With {
            .X = cx,
            .Y = cy,
            .VX = CSng(Math.Cos(angle) * speed),
            .VY = CSng(Math.Sin(angle) * speed - 2), ' initial upward pop
            .Life = SPARKLE_LIFE,
            .Size = rng.Next(2, 5)
        })
        Next
    End Sub
    ''' <summary>
    ''' Fans 14 particles within ±45 degrees of the surface normal at speed 1 to 4, with 1 px extra
    ''' upward velocity and size 3 to 5.
    ''' </summary>
    Public Sub SpawnDust(cx As Single, cy As Single, normal As PointF)
        For i = 1 To 14
            Dim base As Single = CSng(Math.Atan2(normal.Y, normal.X))
            Dim angle As Single = CSng(base + (rng.NextDouble() - 0.5) * Math.PI / 2)
            Dim speed As Single = CSng(rng.NextDouble() * 3 + 1)

            dustParticles.Add(New DustParticle With {
            .X = cx,
            .Y = cy,
            .VX = CSng(Math.Cos(angle) * speed),
            .VY = CSng(Math.Sin(angle) * speed - 1),
            .Life = DUST_LIFE,
            .Size = rng.Next(3, 6)
        })
        Next
    End Sub

    ''' <summary>
    ''' Switches only between Running and Paused and leaves Stopped alone; resuming resets lastTime
    ''' so the paused interval is not replayed as updates.
    ''' </summary>
    Private Sub TogglePause()
        If cGameState = GameState.Running Then
            cGameState = GameState.Paused
            secondTimer.Stop() ' Stop game logic
        ElseIf cGameState = GameState.Paused Then
            cGameState = GameState.Running
            secondTimer.Start() ' Resume game logic
            lastTime = gameClock.ElapsedMilliseconds
        End If

    End Sub

    ''' <summary>
    ''' Pauses a running game during the dialog and restores it if the user declines; a game that
    ''' was already paused stays paused.
    ''' </summary>
    Private Sub ConfirmQuit()
        Dim wasRunning As Boolean = (cGameState = GameState.Running)
        If wasRunning Then
            cGameState = GameState.Paused
            secondTimer.Stop()
        End If

        Dim result = MessageBox.Show("Are you sure you want to quit?", "Confirm Quit",
                                 MessageBoxButtons.YesNo, MessageBoxIcon.Question)

        If result = DialogResult.Yes Then
            cGameState = GameState.Stopped
            ' Stopped is set first so OnFormClosing lets this close through instead of asking
            ' again.
            Application.Exit()
        Else
            If wasRunning Then
                cGameState = GameState.Running
                secondTimer.Start()
                lastTime = gameClock.ElapsedMilliseconds
            End If
        End If
    End Sub


    ''' <summary>
    ''' Any close request, including the title-bar button, is cancelled and turned into the quit
    ''' confirmation unless quitting was already confirmed.
    ''' </summary>
    Protected Overrides Sub OnFormClosing(e As FormClosingEventArgs)
        If cGameState <> GameState.Stopped Then
            e.Cancel = True
            ConfirmQuit()
        End If
    End Sub

End Class
