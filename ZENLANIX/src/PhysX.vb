' Moves registered controls on one shared timer. ApplyGravityOn adds a control with zero speed,
' and StartPhysX starts a single repeating callback. On each tick the gravity components are added
' to every control's speed, the control is shifted by that speed, and it bounces when it crosses a
' window edge.
Imports Microsoft.SmallBasic.Library
<SmallBasicType()> _
Module PhysX
    Public Class PhysData
        Public SpeedX As Primitive
        Public SpeedY As Primitive
        Public Weight As Double
    End Class
    Private PhysObjects As New Dictionary(Of Primitive, PhysData)
    Private t As SmallBasic.ThreadStart
    Public Property GravityX() As Primitive
    Public Property GravityY() As Primitive

    Public Sub StartPhysX()
        ' Checking t first stops repeated calls from starting a second timer.
        If t Is Nothing Then
            t = New SmallBasic.ThreadStart
            t.S = New SmallBasicCallback(AddressOf PhysXTimer)
            t.Times = -1
            t.TimeToWait = 100
            ' The timer runs on its own thread, as SmallBasic.SetInterval's do, so this call returns.
            SmallBasic.SetIntervalForDelegate(t.S, t.TimeToWait, t.Times)
        End If
    End Sub

    Private Sub PhysXTimer()
        For Each Ctrl As Primitive In PhysObjects.Keys
            With PhysObjects(Ctrl)
                ' Speed grows by gravity every tick: with GravityY at 2, the speed runs 2, 4, 6,
                ' so three ticks move a control down 12.
                .SpeedX += GravityX
                .SpeedY += GravityY
                Controls.SetTop(Ctrl, Controls.GetTop(Ctrl) + .SpeedY)
                Controls.SetLeft(Ctrl, Controls.GetLeft(Ctrl) + .SpeedX)
                ' Crossing any edge reverses both speed components, not just the one for that
                ' edge.
                If Controls.GetBottom(Ctrl) > GraphicsWindow.Height OrElse Controls.GetTop(Ctrl) < 0 OrElse Controls.GetLeft(Ctrl) < 0 OrElse Controls.GetRight(Ctrl) > GraphicsWindow.Width Then
                    .SpeedX = -.SpeedX
                    .SpeedY = -.SpeedY
                End If
            End With
        Next
    End Sub

    Public Sub ApplyGravityOn(ByVal Ctrl As Primitive)
        On Error Resume Next
        ' Adding the same control again throws, and On Error skips it, so the control keeps its
        ' current speed.
        PhysObjects.Add(Ctrl, New PhysData With {.Weight = 1 / 0})
    End Sub
End Module
