Imports Microsoft.SmallBasic
Imports Microsoft.SmallBasic.Library
Imports System.Collections.Generic

''' <summary>
''' Contains all physical elements.
''' Warning! A control must first be registered with PhysX.ApplyGravityOn(MyControl)
''' </summary>
<SmallBasicType()> _
Module PhysX
  ''' <summary>
  ''' Gravity. Acceleration in m/s.
  ''' </summary>
  ''' <returns></returns>
  Public Property GravityX As Primitive
  ''' <summary>
  ''' Gravity. Acceleration in m/s.
  ''' </summary>
  ''' <returns></returns>
  Public Property GravityY As Primitive
  ''' <summary>
  ''' Tailored to retain the speed of the Control (SpeedX in m/s)
  ''' </summary>
  Public Class PhysData
    ''' <summary>
    ''' Pixels per tick, added to the position on every tick.
    ''' </summary>
    Public SpeedX As Primitive
    Public SpeedY As Primitive
    Public Weight As Double
  End Class

  ''' <summary>
  ''' Stocking of the speed of the Controls. PhysData enabled physical data (change of speed).
  ''' The timer thread walks it while the program's thread registers controls, hence concurrent.
  ''' </summary>
  Private PhysObjects As New System.Collections.Concurrent.ConcurrentDictionary(Of Primitive, PhysData)
  Private t As FCExtensions.ThreadStart

  ''' <summary>
  ''' Starts the physical event timer.
  ''' </summary>
  Sub StartPhysX()
    ' Only the first call creates the timer; later calls do nothing.
    If t Is Nothing Then
      t = New FCExtensions.ThreadStart
      t.S = AddressOf PhysXTimer
      t.Times = -1
      t.TimeToWait = 100
      t.Start()
    End If
  End Sub
  ''' <summary>
  ''' Event Timer
  ''' </summary>
  Private Sub PhysXTimer()
    For Each L In PhysObjects.Keys
      Dim Data = PhysObjects(L)
      ' Effet de Gravité
      Data.SpeedX += GravityX
      Data.SpeedY += GravityY
      '' Mettre à jour la position de l'objet
      FCControls.SetTop(L, FCControls.GetTop(L) + Data.SpeedY)
      FCControls.SetLeft(L, FCControls.GetLeft(L) + Data.SpeedX)
      ' Inverser le sens dans certains cas
      If FCControls.GetBottom(L) > GraphicsWindow.Height OrElse FCControls.GetTop(L) < 0 OrElse _
        FCControls.GetLeft(L) < 0 OrElse FCControls.GetRight(L) > GraphicsWindow.Width Then
        ' Both speeds are reversed; the control is not moved back inside.
        Data.SpeedX = -Data.SpeedX
        Data.SpeedY = -Data.SpeedY
      End If
    Next
  End Sub

  ''' <summary>
  ''' Control will be dealt with by gravity.
  ''' </summary>
  ''' <param name="Ctrl">Controle must apply physical</param>
  Sub ApplyGravityOn(Ctrl As Primitive)
    'Si c'est déjà pris en compte, ne rien faire.
    On Error Resume Next
    ' TryAdd leaves a control already registered as it is, keeping its current speeds.
    PhysObjects.TryAdd(Ctrl, New PhysData With {.Weight = Double.PositiveInfinity})
  End Sub

End Module
