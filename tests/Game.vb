Imports System.Reflection

''' <summary>
''' Builds the real Form1 on a thread of its own, reaches its private state by reflection and
''' answers the message boxes that it opens.
''' </summary>
Module Game
    Const Flags = BindingFlags.Public Or BindingFlags.NonPublic Or BindingFlags.Instance

    Sub Play(test As Action(Of Form1))
        Dim failure As Exception = Nothing
        Dim thread As New Threading.Thread(
            Sub()
                Application.DoEvents() ' gives this thread its message queue, as the game's own thread has
                Dim f As New Form1()
                Try
                    test(f)
                Catch ex As Exception
                    failure = ex
                Finally
                    RemoveHandler Application.Idle, AddressOf f.GameLoopIdle
                    DirectCast(GetF(f, "secondTimer"), Timer).Stop()
                    f.Dispose()
                End Try
            End Sub)
        thread.SetApartmentState(Threading.ApartmentState.STA)
        thread.Start()
        thread.Join()
        If failure IsNot Nothing Then Runtime.ExceptionServices.ExceptionDispatchInfo.Capture(failure).Throw()
    End Sub

    Function GetF(f As Form1, name As String) As Object
        Return GetType(Form1).GetField(name, Flags).GetValue(f)
    End Function

    Sub SetF(f As Form1, name As String, value As Object)
        Dim field = GetType(Form1).GetField(name, Flags)
        If field.FieldType.IsEnum Then value = [Enum].Parse(field.FieldType, value.ToString())
        field.SetValue(f, value)
    End Sub

    Function Ent(f As Form1, name As String) As Form1.Entity
        Return GetF(f, name)
    End Function

    Function Run(f As Form1, name As String, ParamArray args() As Object) As Object
        Try
            Return GetType(Form1).GetMethod(name, Flags).Invoke(f, args)
        Catch ex As TargetInvocationException
            Runtime.ExceptionServices.ExceptionDispatchInfo.Capture(ex.InnerException).Throw()
            Return Nothing
        End Try
    End Function

    Sub Press(f As Form1, key As Keys)
        Run(f, "OnKeyDown", New KeyEventArgs(key))
    End Sub

    ''' <summary>Lays a ball of the given type at (x, y), in flight when <paramref name="vx"/> is set.</summary>
    Sub SetBall(f As Form1, type As String, x As Single, y As Single, Optional vx As Single = 0)
        SetF(f, "currentBallType", type)
        Dim size = If(type = "Heavy", 20, 14)
        SetF(f, "ball", New Form1.Entity With {.X = x, .Y = y, .W = size, .H = size})
        SetF(f, "ballInFlight", vx <> 0)
        SetF(f, "ballVX", vx)
        SetF(f, "ballVY", 0F)
    End Sub

    ''' <summary>Leaves one enemy, at (x, y), moving down and right.</summary>
    Sub SetEnemy(f As Form1, x As Single, y As Single)
        SetF(f, "enemies", New List(Of Form1.Entity) From {New Form1.Entity With {.X = x, .Y = y, .W = 26, .H = 26}})
        SetF(f, "enemyVel", New List(Of PointF) From {New PointF(2, 2)})
    End Sub

    ''' <summary>Holds the bucket still, then lays the ball in it <paramref name="offset"/> px below its top.</summary>
    Sub IntoBucket(f As Form1, type As String, offset As Single)
        SetEnemy(f, 400, 600)
        SetF(f, "bucketMoveMode", "Paused")
        SetF(f, "bucketModeFramesLeft", 100)
        Run(f, "UpdateGame")
        Dim b = Ent(f, "bucket")
        SetBall(f, type, b.X, b.Y + offset)
        Run(f, "UpdateGame")
    End Sub

    ''' <summary>Flies the ball into the left face of obstacle <paramref name="index"/>.</summary>
    Sub HitObstacle(f As Form1, index As Integer, type As String)
        SetEnemy(f, 400, 600)
        SetF(f, "frameCounter", 10)
        Dim o As Form1.Entity = GetF(f, "obstacles")(index)
        SetBall(f, type, o.X - 12, o.Y + 60, 5)
        Run(f, "UpdateGame")
    End Sub

    ''' <summary>Clicks the button that reads <paramref name="button"/> on the next message box.</summary>
    Sub Answer(button As String)
        Dim timer As New Timer With {.Interval = 100}
        AddHandler timer.Tick,
            Sub()
                For Each box As Form In Application.OpenForms
                    For Each c As Control In box.Controls
                        If TypeOf c Is Button AndAlso c.Text.Replace("&", "") = button Then
                            timer.Dispose()
                            DirectCast(c, Button).PerformClick()
                            Return
                        End If
                    Next
                Next
            End Sub
        timer.Start()
    End Sub
End Module
