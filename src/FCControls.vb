Imports System.Windows
Imports System.Windows.Controls
Imports Microsoft.SmallBasic.Library
Imports Microsoft.SmallBasic.Library.Internal

''' <summary>
''' The position of a shape or control on the graphics window's canvas. WPF elements belong to the
''' window's thread, so each call runs there through InvokeWithReturn.
''' </summary>
Friend Module FCControls
    ''' <summary>
    ''' The lookup and Read both run inside the delegate that the window's InvokeWithReturn
    ''' executes, found by name through CallGWinSubInternal. The Double that Read returns is wrapped
    ''' in a Primitive.
    ''' </summary>
    Private Function Measure(ByVal Name As Primitive, ByVal Read As Func(Of FrameworkElement, Double)) As Primitive
        Return Shapes_Internal.CallGWinSubInternal("InvokeWithReturn", New InvokeHelperWithReturn(Function() New Primitive(Read(Shapes_Internal.GetShape(Name)))))
    End Function

    ''' <summary>
    ''' InvokeHelperWithReturn must return a value, so Move is wrapped and Nothing is returned.
    ''' </summary>
    Private Sub Place(ByVal Name As Primitive, ByVal Move As Action(Of FrameworkElement))
        Shapes_Internal.CallGWinSubInternal("InvokeWithReturn", New InvokeHelperWithReturn(Function()
                                                                                              Move(Shapes_Internal.GetShape(Name))
                                                                                              Return Nothing
                                                                                          End Function))
    End Sub

    Friend Function GetLeft(ByVal Name As Primitive) As Primitive
        ' Canvas.GetLeft gives NaN for an element whose left was never set, and that NaN is what
        ' is returned.
        Return Measure(Name, Function(Shape) Canvas.GetLeft(Shape))
    End Function

    Friend Function GetTop(ByVal Name As Primitive) As Primitive
        Return Measure(Name, Function(Shape) Canvas.GetTop(Shape))
    End Function

    Friend Function GetRight(ByVal Name As Primitive) As Primitive
        ' The right edge is the left plus the rendered width: a left of 10 and an ActualWidth of
        ' 30 give 40. A NaN left gives NaN here as well.
        Return Measure(Name, Function(Shape) Canvas.GetLeft(Shape) + Shape.ActualWidth)
    End Function

    Friend Function GetBottom(ByVal Name As Primitive) As Primitive
        Return Measure(Name, Function(Shape) Canvas.GetTop(Shape) + Shape.ActualHeight)
    End Function

    Friend Sub SetLeft(ByVal Name As Primitive, ByVal Value As Primitive)
        ' Value becomes a Double through Primitive's conversion, so text that is not a number
        ' places the shape at 0.
        Place(Name, Sub(Shape) Canvas.SetLeft(Shape, Value))
    End Sub

    Friend Sub SetTop(ByVal Name As Primitive, ByVal Value As Primitive)
        Place(Name, Sub(Shape) Canvas.SetTop(Shape, Value))
    End Sub
End Module
