Imports Microsoft.SmallBasic.Library

''' <summary>
''' Hands .NET objects to Small Basic programs as "OBJ://" handles, and reads Small Basic arrays.
''' </summary>
Friend Module FCInterop
    ''' <summary>
    ''' Handle table: each handle with the object behind it.
    ''' </summary>
    Friend _Dic As New Dictionary(Of String, Object)
    Private _LastId As Integer

    ''' <summary>
    ''' The id after "OBJ://" holds no "/", as FCXml builds node handles from it. An object that is
    ''' already in the table gets back the handle it has.
    ''' </summary>
    Friend Function CreateHandleFor(ByVal Obj As Object) As Primitive
        Dim Known As KeyValuePair(Of String, Boolean) = DicContainsValue(_Dic, Obj)
        If Known.Value Then
            Return Known.Key
        End If
        _LastId += 1
        Dim Handle As String = "OBJ://" & _LastId
        _Dic.Add(Handle, Obj)
        Return Handle
    End Function

    ''' <summary>
    ''' An unknown handle throws KeyNotFoundException.
    ''' </summary>
    Friend Function ValueOf(ByVal Handle As Primitive) As Object
        Return _Dic(Handle)
    End Function

    ''' <summary>
    ''' Drops the handle, and disposes its object when it can be; an unknown handle is ignored.
    ''' </summary>
    Friend Sub ReleaseObject(ByVal Handle As Primitive)
        Dim Obj As Object = Nothing
        If _Dic.TryGetValue(Handle, Obj) Then
            _Dic.Remove(Handle)
            If TypeOf Obj Is IDisposable Then
                CType(Obj, IDisposable).Dispose()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Points in the array's order; each item is an array with X at index 1 and Y at index 2.
    ''' </summary>
    Friend Function GetPtsFromPrimitve(ByVal Points As Primitive) As List(Of Drawing.PointF)
        Dim Pts As New List(Of Drawing.PointF)
        For Each Point As Primitive In Primitive.ConvertToMap(Points).Values
            Dim XY As Dictionary(Of Primitive, Primitive) = Primitive.ConvertToMap(Point)
            Pts.Add(New Drawing.PointF(CDbl(XY(1)), CDbl(XY(2))))
        Next
        Return Pts
    End Function

    ''' <summary>
    ''' Each index of the array with its value, in the array's order.
    ''' </summary>
    Friend Function GetDictionnaryFromPrimitive(ByVal Array As Primitive) As Dictionary(Of Primitive, Primitive)
        Return Primitive.ConvertToMap(Array)
    End Function
End Module
