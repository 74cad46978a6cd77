''' <summary>
''' Holds four public integer bounds, which are all zero by default or converted with CInt from four
''' untyped constructor arguments.
''' </summary>
Public Class PdrRect
    Public xMin As Integer 'Twipで表現
    Public xMax As Integer
    Public yMin As Integer
    Public yMax As Integer

    Public Sub New()
        xMin = 0
        xMax = 0
        yMin = 0
        yMax = 0
    End Sub

    Public Sub New(ByVal x1, ByVal y1, ByVal x2, ByVal y2)
        xMin = CInt(x1)
        xMax = CInt(y1)
        yMin = CInt(x2)
        yMax = CInt(y2)

    End Sub

End Class
