Imports System.Xml
Imports Microsoft.SmallBasic.Library
Imports Xunit

Public Class InteropTests
    <Fact>
    Public Sub AnObjectKeepsItsHandleUntilReleased()
        Dim First As New XmlDocument()
        Dim Second As New XmlDocument()
        ' The same object gets back its existing handle, and a different object gets a new one.
        Dim Handle As Primitive = FCInterop.CreateHandleFor(First)
        Assert.NotEqual(Handle, FCInterop.CreateHandleFor(Second))
        Assert.Equal(Handle, FCInterop.CreateHandleFor(First))
        Assert.Same(First, FCInterop.ValueOf(Handle))
        FCInterop.ReleaseObject(Handle)
        Assert.Throws(Of KeyNotFoundException)(Function() FCInterop.ValueOf(Handle))
        ' A released object gets a fresh handle, because ids only grow.
        Assert.NotEqual(Handle, FCInterop.CreateHandleFor(First))
    End Sub

    <Fact>
    Public Sub ReleasingDisposesTheObject()
        Dim Image As New Drawing.Bitmap(2, 2)
        FCInterop.ReleaseObject(FCInterop.CreateHandleFor(Image))
        ' A disposed GDI+ Bitmap throws ArgumentException when its Width is read.
        Assert.Throws(Of ArgumentException)(Function() Image.Width)
    End Sub

    <Fact>
    Public Sub PointsComeInTheArraysOrder()
        ' The outer indices "b" and "a" are out of order, and so are the inner 2 and 1. Points
        ' follow the outer array's order, and X and Y are read by index 1 and 2 rather than by
        ' position, so the first point is (5, 7).
        Dim Points As New Dictionary(Of Primitive, Primitive) From {
            {"b", Primitive.ConvertFromMap(New Dictionary(Of Primitive, Primitive) From {{2, 7}, {1, 5}})},
            {"a", Primitive.ConvertFromMap(New Dictionary(Of Primitive, Primitive) From {{1, 1.5}, {2, -2}})}}
        Assert.Equal({New Drawing.PointF(5, 7), New Drawing.PointF(1.5, -2)}, FCInterop.GetPtsFromPrimitve(Primitive.ConvertFromMap(Points)))
    End Sub

    <Fact>
    Public Sub AnArraysIndicesComeWithTheirValuesInOrder()
        ' A ";", a "\", an "=" and an empty value must all survive the round trip, still in order.
        Dim Values As New Dictionary(Of Primitive, Primitive) From {{"z", "last;"}, {1, "\="}, {"a", ""}}
        Assert.Equal(Values.ToList(), FCInterop.GetDictionnaryFromPrimitive(Primitive.ConvertFromMap(Values)).ToList())
    End Sub
End Class
